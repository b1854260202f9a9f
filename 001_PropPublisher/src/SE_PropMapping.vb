' Turns configured mapping rules into new values for a Solid Edge document's properties and
' material. GetConfiguration must run first: it parses each rule into a CMapping with a key
' condition, a comparison mode, a destination and a template of <collection|property>
' placeholders. A mapping pass clears the shared PropertiesIntern cache and evaluates the valid
' rules in index order against values read through that cache. The results are stored back in the
' cache, and SavePropertiesToFile writes only the entries marked changed to the document. Because
' rules read from the same cache they write to, a later rule sees the value an earlier rule
' produced in the same pass. aMapKeyFound records, per rule, whether its key was found in the last
' pass, and UserDialogWished reads it.
Option Strict On
Option Explicit On

Imports VALRETIA.SolidEdge.Basic
Imports System.Collections.Generic

Friend Module SE_PropMapping
    ''' <summary>
    ''' Set only by GetConfiguration; every public entry point dereferences it, so calling them
    ''' before GetConfiguration raises a NullReferenceException.
    ''' </summary>
    Private GConfig As MyProgramOptions
    Private CurrentUser As String
    ''' <summary>
    ''' Cache of property values for the document being processed, keyed by lower-cased
    ''' "collection|property"; each pass starts by clearing it through InitPropertiesIntern.
    ''' </summary>
    Public PropertiesIntern As CPropertiesIntern
    ''' <summary>
    ''' Becomes True when any rule's parsed destination collection is MechanicalModeling (compared
    ''' case-insensitively), telling callers that material must also be mapped when a document is
    ''' opened.
    ''' </summary>
    Public DoMaterialMappingAtOpen As Boolean

    ''' <summary>
    ''' One entry per configured rule, at the same index as GlobalConfigExtended.PropertyMappings;
    ''' that index is also passed to the dialog and used in log lines as M#n.
    ''' </summary>
    Private aMappings() As CMapping
    ''' <summary>
    ''' Parallel to aMappings. It is allocated only when at least one rule is configured, which is
    ''' enough because every loop over it is bounded by aMappings.Length.
    ''' </summary>
    Private aMapKeyFound() As Boolean


#Region "Init and Finish Mapping"
    ''' <summary>
    ''' KeyProperty has the form "[!]Coll|Prop[|Value]" or "[!]Coll|Prop|{==}|[Coll2|]Prop2", or a
    ''' bare "[!]Prop" for the Custom collection. Mapping has the form "[Coll|]Prop:template".
    ''' </summary>
    Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        Dim i As Integer
        Dim v() As String, v2() As String
        Dim ok As Boolean
        With MyConfig.GlobalConfigExtended
            GConfig = MyConfig
            ' Replaces any cache built for an earlier configuration.
            PropertiesIntern = New CPropertiesIntern

            DoMaterialMappingAtOpen = False

            Dim count As Integer
            count = .PropertyMappings.Count
            ' With zero rules this gives an empty array, so later loops over aMappings do nothing.
            ReDim aMappings(count - 1)
            For i = 0 To count - 1
                ok = True
                aMappings(i) = New CMapping

                aMappings(i).NoDialogWhenKeyFound = .PropertyMappings(i).NoDialogWhenKeyMatch
                v = .PropertyMappings(i).KeyProperty.Split("|"c)
                ' Split always returns at least one element, so v(0) exists. An empty KeyProperty
                ' yields v(0) = "", which makes the rule unconditional (NoCompare).
                If v.Length <= 1 Then
                    If v(0) = "" Then
                        aMappings(i).KeyColl = ""
                        aMappings(i).KeyProp = ""
                        aMappings(i).CompareMode = CMapping.ECompare.NoCompare
                    Else
                        ' A bare name means a Custom property, and CompareMode keeps its default
                        ' CompareExists. For example, "!Title" runs the rule only when
                        ' Custom|Title is missing.
                        aMappings(i).KeyColl = "Custom"
                        If v(0).StartsWith("!") Then
                            aMappings(i).NegateCondition = True
                            aMappings(i).KeyProp = v(0).Substring(1)
                            ' A lone "!" has no property to test, so the rule is marked invalid
                            ' and "?" is shown in the log.
                            If aMappings(i).KeyProp = "" Then aMappings(i).KeyProp = "?" : ok = False
                        Else
                            aMappings(i).KeyProp = v(0)
                        End If
                    End If
                ElseIf v.Length >= 2 Then
                    ' With two or more parts the optional "!" belongs to the collection part, e.g.
                    ' "!Summary|Title".
                    If v(0).StartsWith("!") Then
                        aMappings(i).NegateCondition = True
                        aMappings(i).KeyColl = v(0).Substring(1)
                    Else
                        aMappings(i).KeyColl = v(0)
                    End If
                    aMappings(i).KeyProp = v(1)
                    ' Or evaluates both sides; an empty collection or property makes the rule
                    ' invalid, although CompareMode is still parsed below.
                    If aMappings(i).KeyColl = "" Or aMappings(i).KeyProp = "" Then ok = False
                End If

                If v.Length >= 3 Then
                    ' "{==}" compares the key with another property. "Custom|A|{==}|Summary|Title"
                    ' compares it with Summary|Title, while "Custom|A|{==}|B" compares it with
                    ' Custom|B. With nothing after "{==}", CompareMode stays CompareExists.
                    If v(2) = "{==}" Then
                        If v.Length >= 5 Then
                            aMappings(i).CompareMode = CMapping.ECompare.CompareOtherProperty
                            aMappings(i).KeyCompareColl = v(3)
                            aMappings(i).KeyCompareProp = v(4)
                        ElseIf v.Length = 4 Then
                            aMappings(i).CompareMode = CMapping.ECompare.CompareOtherProperty
                            aMappings(i).KeyCompareColl = "Custom"
                            aMappings(i).KeyCompareProp = v(3)
                        End If
                    Else
                        ' Any other third part is a literal. "Custom|Type|Part" runs the rule only
                        ' when Custom|Type is exactly "Part".
                        aMappings(i).CompareMode = CMapping.ECompare.CompareConstant
                        aMappings(i).KeyValue = v(2)
                    End If
                End If

                ' The destination is parsed only for rules that are still valid, so an invalid
                ' rule keeps DestColl and DestProp as Nothing.
                If ok Then
                    With aMappings(i)
                        ' Text before the first colon is the destination and v(1) is the template,
                        ' e.g. "Summary|Title:<Custom|Name> <Custom|Size>". Anything after a
                        ' second colon is not part of v(1).
                        v = GConfig.GlobalConfigExtended.PropertyMappings(i).Mapping.Split(":"c)
                        If v.Length > 1 Then
                            v2 = v(0).Split("|"c)
                            If v2.Length > 1 Then
                                .DestColl = v2(0)
                                .DestProp = v2(1)
                            Else
                                ' A destination without "|" names a Custom property; an empty one
                                ' invalidates the rule.
                                If v2(0) <> "" Then
                                    .DestProp = v2(0)
                                    .DestColl = "Custom"
                                Else
                                    ok = False
                                    .DestProp = ""
                                    .DestColl = ""
                                End If
                            End If

                            .Mapping = v(1)
                            ' Case-insensitive test, matching the checks in GetProperty,
                            ' SetProperty and SetMaterialAtDocumentOpen.
                            If .DestColl.ToUpper = "MECHANICALMODELING" Then DoMaterialMappingAtOpen = True
                        Else
                            ' Without a colon there is no template, so the rule is invalid.
                            ok = False
                            .DestProp = ""
                            .DestColl = ""
                            .Mapping = ""
                        End If

                        ' -1 means no dialog field; with the dialog enabled, the index returned by
                        ' SE_AskProperties.SetPropDialogIndex for this destination is stored.
                        .PropFieldIndex = -1
                        If GConfig.GlobalConfigMain.EnableDialog Then
                            .PropFieldIndex = SE_AskProperties.SetPropDialogIndex(.DestColl, .DestProp, i)
                        End If
                    End With
                End If
                ' Set for every rule, so CalculatePropertyMappings and SetMaterialAtDocumentOpen
                ' can skip unparsable ones without removing them from the array.
                aMappings(i).IsValid = ok
            Next i
            If count > 0 Then
                If count > i Then ReDim Preserve aMappings(i - 1)
                ' Re-created on each configuration, so key-found flags from an earlier
                ' configuration are dropped.
                ReDim aMapKeyFound(aMappings.Length - 1)
                count = i
            End If

            ' Parsing above happens regardless of this switch; only the log and the later passes
            ' depend on it.
            If GConfig.GlobalConfigMain.EnablePropertyMapping Then
                g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: ON")
                g_Logging.WriteLog("CONF", 0, 0, "Mappings: " & CStr(count))
                For i = 0 To count - 1
                    With aMappings(i)
                        Dim negateStr As String = IIf(.NegateCondition, "NOT ", "").ToString()
                        ' "always" is logged for NoCompare rules, which never touch the key.
                        Dim condStr As String = "always"
                        If .CompareMode = CMapping.ECompare.CompareExists Then
                            condStr = String.Format("exists <{0}>|<{1}>", .KeyColl, .KeyProp)
                        ElseIf .CompareMode = CMapping.ECompare.CompareConstant Then
                            condStr = String.Format("<{0}>|<{1}> == ({2})", .KeyColl, .KeyProp, .KeyValue)
                        ElseIf .CompareMode = CMapping.ECompare.CompareOtherProperty Then
                            condStr = String.Format("<{0}>|<{1}> == <{2}>|<{3}>", .KeyColl, .KeyProp, .KeyCompareColl, .KeyCompareProp)
                        End If
                        Dim mapStr As String = String.Format("<{0}>|<{1}>", .DestColl, .DestProp)
                        ' Dialog is logged as the inverse of NoDialogWhenKeyFound.
                        g_Logging.WriteLog("CONF", 0, 0, String.Format("Mapping {0}: IF {1}{2} THEN {3} := <{4}>, Dialog={5}", i, negateStr, condStr, mapStr, .Mapping, Not (.NoDialogWhenKeyFound)))
                    End With
                Next
                g_Logging.WriteLog("CONF", 0, 0, "Material Empty Texts:  <" & .MaterialEmptyTexts & ">")
                g_Logging.WriteLog("CONF", 0, 0, "User replaces Standard name <" & .StandardUsername & ">")
                g_Logging.WriteLog("CONF", 0, 0, "Users: " & CStr(.User.Count))
                For Each u As UserTranslation In .User
                    g_Logging.WriteLog("CONF", 0, 0, "Replace " & u.ToString)
                Next
            Else
                g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: OFF")
            End If
        End With
    End Sub


    ''' <summary>
    ''' Runs one full pass: clear cache, evaluate every valid rule, write changed values. It does
    ''' nothing when mapping is disabled.
    ''' </summary>
    Public Sub SetMappedProperties(ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If GConfig.GlobalConfigMain.EnablePropertyMapping Then
            g_Logging.IndentLog()
            g_Logging.LoggingModule = "MAP "
            g_Logging.WriteLog(2, "Begin Set mapped properties")
            ' Init internal Properties, Init mapped data table
            InitPropertiesIntern()

            ' Must follow the cache reset, otherwise values cached for a previously processed
            ' document would be used in conditions and templates.
            CalculatePropertyMappings(oDocument)

            ' Save changed properties
            SavePropertiesToFile(oDocument)
            g_Logging.WriteLog(2, "End Set mapped properties")
            g_Logging.UnindentLog()
        End If
    End Sub

    ''' <summary>
    ''' Dropping all entries forces the next GetProperty calls to read fresh values from the
    ''' document.
    ''' </summary>
    Public Sub InitPropertiesIntern()
        PropertiesIntern.Clear()
    End Sub

    ' special case mapping of material
    Public Sub SetMaterialAtDocumentOpen(ByVal seDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        g_Logging.LoggingModule = "MAP "
        ' Material exists only in part and sheet metal documents; other types are only logged.
        If (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) Or (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument) Then
            g_Logging.WriteLog(1, "Mapping Material in " & seDocument.Name)
            InitPropertiesIntern()
            ' Only valid rules targeting MechanicalModeling run here. aMapKeyFound is updated just
            ' for those indices, so other rules keep their flags from the last full pass.
            For i As Integer = 0 To aMappings.Length - 1
                If aMappings(i).IsValid AndAlso aMappings(i).DestColl.ToUpper() = "MECHANICALMODELING" Then
                    CalculateMapping(i, seDocument)
                End If
            Next
            ' Besides writing, this may rerun all rules when the dialog flags are set, as
            ' SavePropertiesToFile does in that case.
            SavePropertiesToFile(seDocument)
        Else
            g_Logging.WriteLog(1, "No Mapping Material in " & seDocument.Name)
        End If
    End Sub
#End Region

#Region "Calculate Mappings"
    ''' <summary>
    ''' Test if a Key property given in any mapping does not lead to a dialog when it has a value or not.
    ''' </summary>
    ''' <returns>True when no mapping allows this directly without dialog, false when dialog is always wished.</returns>
    Public Function UserDialogWished() As Boolean
        ' With mapping disabled, no rule can suppress the dialog, so the dialog is always wished.
        If Not GConfig.GlobalConfigMain.EnablePropertyMapping Then
            Return True
        End If
        Dim ret As Boolean = True
        If aMappings.Length > 0 Then
            For i As Integer = 0 To aMappings.Length - 1
                ' Uses the flags from the most recent pass; one rule whose key was found and that
                ' has NoDialogWhenKeyFound set is enough. For example, if rule 2 found its key and
                ' has NoDialogWhenKeyFound, the result is False.
                If aMapKeyFound(i) And aMappings(i).NoDialogWhenKeyFound Then
                    g_Logging.WriteLog("MAP ", 4, "No Dialog, Key found: " & aMappings(i).KeyProp)
                    ret = False
                    Exit For
                End If
            Next
        End If
        Return ret
    End Function

    Public Sub SavePropertiesToFile(ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        ' When the dialog is enabled and DoDialog holds, all rules are evaluated again on the
        ' current cache before anything is written.
        If GConfig.GlobalConfigMain.EnableDialog And DoDialog Then CalculatePropertyMappings(oDocument)
        g_Logging.WriteLog("MAP ", 4, "Save changed Properties")
        ' Iterates through PropInternEnum in the sorted, lower-cased key order.
        For Each p As CProperty In PropertiesIntern
            With p
                ' Entries only read for conditions or templates are never written; only those
                ' whose value differs from the loaded one are.
                If .Changed Then
                    g_Logging.WriteLog("MAP ", 4, String.Format("Set property {0} in {1} = ""{2}"" (was ""{3}"")", .PropName, .PropCollection, .Value, .OldValue))
                    ' A failed write is logged and the loop continues with the remaining
                    ' properties.
                    If PropertiesIntern.SetProperty(oDocument, .PropCollection, .PropName, .Value) = False Then
                        g_Logging.WriteLog("MAP ", 0, String.Format("Failed to set property {0} in {1} = ""{2}""", .PropName, .PropCollection, .Value))
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' calculate all mappings for all mapping keys, and changes the target properties if one of them is matched.
    ''' </summary>
    ''' <remarks>after calculation only Material can change.</remarks>
    Public Sub CalculatePropertyMappings(ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If GConfig.GlobalConfigMain.EnablePropertyMapping = False Then
            Return
        End If
        g_Logging.IndentLog()
        g_Logging.WriteLog("MAP ", 2, "Calculate all mappings")
        Dim i As Integer
        For i = 0 To aMappings.Length - 1
            ' Cleared for every rule, so an invalid rule always reports its key as not found to
            ' UserDialogWished.
            aMapKeyFound(i) = False
            If aMappings(i).IsValid Then CalculateMapping(i, oDocument)
        Next
        g_Logging.UnindentLog()
    End Sub


    ''' <summary>
    ''' Returns the new destination value when the rule fires and its template resolves, otherwise
    ''' Nothing. Either way, the destination ends up cached and flagged as a mapping target.
    ''' </summary>
    Public Function CalculateMapping(ByVal mapIndex As Integer, ByVal document As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As String
        Dim ret As String = Nothing
        Dim mapping As CMapping = aMappings(mapIndex)
        Dim sMappedString As String
        Dim sTargetString As String
        Dim hasCond As Boolean = True

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "MAP "
        ' aMapKeyFound(mapIndex) is passed ByRef, so DoExecuteMapping stores this pass's key-found
        ' result directly in the module array.
        If DoExecuteMapping(mapping, document, mapIndex, hasCond, aMapKeyFound(mapIndex)) Then
            If hasCond Or (aMapKeyFound(mapIndex)) Then 'test Destination, to calculate a new target setting
                sMappedString = GetMappedString(mapping.Mapping, document)
                Dim logMessage As String
                logMessage = String.Format("M#{0}: Do mapping: <{1}> ==> {2}({3})", mapIndex, mapping.Mapping, mapping.DestProp, mapping.DestColl)
                If sMappedString Is Nothing Then
                    g_Logging.WriteLog(0, String.Format("{0}, Error when combining new string", logMessage))
                Else
                    g_Logging.WriteLog(2, String.Format("{0}, New value: {1}({2})=""{3}""", logMessage, mapping.DestProp, mapping.DestColl, sMappedString))
                End If

                If Not sMappedString Is Nothing Then 'if no default material or other error, no change will be done
                    ' GetTargetProperty must come first: it caches the destination and marks it as
                    ' target, and SetPropertyValue ignores keys that are not cached yet.
                    PropertiesIntern.GetTargetProperty(document, mapping.DestColl, mapping.DestProp)
                    ret = sMappedString
                    ' The new value goes through CProperty.Value, which sets Changed only if it
                    ' differs from the loaded value.
                    PropertiesIntern.SetPropertyValue(mapping.DestColl, mapping.DestProp, sMappedString)
                End If
            End If
        Else
            ' When the condition fails, the current destination value is cached and flagged as
            ' target. Writing it back is not a change unless an earlier rule already changed this
            ' property, in which case that value is kept.
            sTargetString = PropertiesIntern.GetTargetProperty(document, mapping.DestColl, mapping.DestProp)
            PropertiesIntern.SetPropertyValue(mapping.DestColl, mapping.DestProp, sTargetString)
        End If
        g_Logging.UnindentLog()
        Return ret
    End Function

    ''' <summary>
    ''' Test if condition of mapping matches.
    ''' </summary>
    ''' <param name="mapping">the mapping to execute</param>
    ''' <param name="document">the actual document</param>
    ''' <param name="mapIndex">the mapping index (startig with 0). Only to be added in the log</param>
    ''' <param name="hasCondition">any condition exists?</param>
    ''' <returns>true, when it matches mapping condition and mapping can start</returns>
    Private Function DoExecuteMapping(ByVal mapping As CMapping, ByVal document As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal mapIndex As Integer, _
ByRef hasCondition As Boolean, ByRef keyFound As Boolean) As Boolean
        ' Returns the final decision after negation. hasCondition is False only for NoCompare, and
        ' keyFound reports whether the key property has a value, before any negation.
        Dim doMapping As Boolean = False
        Dim LogMessage As String = ""
        keyFound = False ' asume no key found
        ' NoCompare counts as key found, so an unconditional rule with NoDialogWhenKeyFound always
        ' suppresses the dialog.
        If mapping.CompareMode = CMapping.ECompare.NoCompare Then
            doMapping = True
            keyFound = True ' assume a key is used with no condition
            hasCondition = False
            LogMessage = String.Format("M#{0}: No condition", mapIndex)
        Else
            hasCondition = True
            Dim CurrentValue As String = Nothing
            Dim compareValue As String = Nothing
            ' Read through the cache, so a key written by an earlier rule in the same pass is seen
            ' with its mapped value.
            CurrentValue = PropertiesIntern.GetProperty(document, mapping.KeyColl, mapping.KeyProp)
            ' Found means the read returned something; an empty string still counts as found.
            keyFound = CurrentValue IsNot Nothing
            If mapping.CompareMode = CMapping.ECompare.CompareOtherProperty Then
                compareValue = PropertiesIntern.GetProperty(document, mapping.KeyCompareColl, mapping.KeyCompareProp)
            End If

            Dim nt As String = ""
            If mapping.CompareMode = CMapping.ECompare.CompareExists Then
                nt = IIf(mapping.NegateCondition, "not ", "").ToString
                ' CompareExists fires exactly when the key has a value; negation is applied at the
                ' end.
                doMapping = keyFound
                LogMessage = String.Format("M#{0}: Test if key property {4}({3}) {1}exits: {2}found", mapIndex, _
                    nt, IIf(doMapping, "", "not "), mapping.KeyColl, mapping.KeyProp)
            ElseIf mapping.CompareMode = CMapping.ECompare.CompareConstant Then
                ' check KeyValue
                nt = IIf(mapping.NegateCondition, "not ", "").ToString
                If keyFound Then
                    ' String.Equals is ordinal and case-sensitive, so "part" does not match
                    ' "Part".
                    doMapping = CurrentValue.Equals(mapping.KeyValue)
                    LogMessage = String.Format("M#{0}: Test key value of {4}({3}) {1}equals {6}: ""{5}""{2}""{6}""", mapIndex, _
                        nt, IIf(doMapping, " == ", " != "), mapping.KeyColl, mapping.KeyProp, CurrentValue, mapping.KeyValue)
                Else
                    ' A missing key counts as no match, and negation below turns it into a match.
                    ' "!Custom|Type|Part" therefore runs when Type is missing.
                    doMapping = False
                    nt = IIf(mapping.NegateCondition, "(NOT) ", "").ToString
                    LogMessage = String.Format("M#{0}: {1}Key property {4}({3}) not found", _
                        mapIndex, nt, IIf(doMapping, " == ", " != "), mapping.KeyColl, mapping.KeyProp)
                End If
            ElseIf mapping.CompareMode = CMapping.ECompare.CompareOtherProperty Then
                nt = IIf(mapping.NegateCondition, "not ", "").ToString
                ' Both properties must have a value; if either is missing the test fails, and a
                ' negated rule then runs.
                If keyFound And (compareValue IsNot Nothing) Then
                    doMapping = CurrentValue.Equals(compareValue)
                    LogMessage = String.Format("M#{0}: Test key values of {4}({3}) and {6}({5}) are {1}equal: ""{7}""{2}""{8}""", mapIndex, _
                        nt, IIf(doMapping, " == ", " != "), mapping.KeyColl, mapping.KeyProp, mapping.KeyCompareColl, _
                        mapping.KeyCompareProp, CurrentValue, compareValue)
                Else
                    doMapping = False
                    nt = IIf(mapping.NegateCondition, "(NOT) ", "").ToString
                    LogMessage = String.Format("M#{0}: {1}Test key values are equal (value not found): {3}({2}) {4}, {6}({5}) {7}", mapIndex, _
                        nt, mapping.KeyColl, mapping.KeyProp, IIf(keyFound, "found", "not found"), mapping.KeyCompareColl, _
                        mapping.KeyCompareProp, IIf(compareValue IsNot Nothing, "found", "not found"))
                End If
            End If

            ' Negation flips every conditional outcome, including the not-found cases above.
            If mapping.NegateCondition Then
                doMapping = Not doMapping
            End If
        End If

        g_Logging.WriteLog(3, String.Format("{0} --> {1}execute mapping", LogMessage, IIf(doMapping, "", "do not ")))
        Return doMapping
    End Function

    ''' <summary>
    ''' calculate the destination value of a mapping from found values.
    ''' </summary>
    ''' <param name="oDocument">a document object from Solid Edge, can be nothing, if it not yet exists</param>
    Private Function GetMappedString(ByVal sMapping As String, ByVal oDocument As Object) As String
        ' Returns the template with each <...> placeholder replaced, "" for an empty template, or
        ' Nothing when any referenced property has no value.
        Dim ret As String
        ' A placeholder takes at least two characters, so the template's length bounds their count.
        Dim sMapNames(Len(sMapping)), sMapColls(Len(sMapping)), sMapProps(Len(sMapping)) As String
        ' Per placeholder: 0 uses the whole value, 1 the text before the first "-", 2 the text
        ' after it.
        Dim iValuePart(Len(sMapping)) As Integer
        If sMapping <> "" Then
            Dim n As Integer
            Dim sMappedValue As String
            Dim iPos As Integer = 0
            Dim s As String
            Dim nPlaceholders As Integer = 0
            ' sGetNamedSubString yields the next placeholder text and updates iPos; the loop ends
            ' once iPos is no longer positive.
            s = sGetNamedSubString(iPos, sMapping, "<", ">")
            While (iPos > 0)
                ' The raw text, including any (STDP1)/(STDP2) prefix, is kept so that the exact
                ' placeholder can be found again when substituting.
                sMapNames(nPlaceholders) = s
                If s <> "" Then
                    Dim v() As String
                    v = s.Split("|"c)
                    iValuePart(nPlaceholders) = 0
                    If v.Length >= 2 Then
                        sMapColls(nPlaceholders) = v(0)
                        sMapProps(nPlaceholders) = v(1)
                        ' A prefix on the collection selects part of the value, e.g.
                        ' "<(STDP1)Custom|Norm>" reads Custom|Norm and keeps its first part.
                        If sMapColls(nPlaceholders).StartsWith("(STDP1)") Then
                            iValuePart(nPlaceholders) = 1
                            sMapColls(nPlaceholders) = v(0).Substring("(STDP1)".Length)
                        ElseIf sMapColls(nPlaceholders).StartsWith("(STDP2)") Then
                            iValuePart(nPlaceholders) = 2
                            sMapColls(nPlaceholders) = v(0).Substring("(STDP2)".Length)
                        End If
                        nPlaceholders += 1
                    ElseIf v.Length >= 1 Then
                        ' A placeholder without "|" names a Custom property, e.g. "<Size>" reads
                        ' Custom|Size.
                        sMapColls(nPlaceholders) = "Custom"
                        sMapProps(nPlaceholders) = v(0)
                        nPlaceholders += 1
                    Else
                        nPlaceholders = 0
                        ret = "ERROR"
                        Exit While
                    End If
                Else
                    ' An empty "<>" is counted but has no property; it is substituted with ""
                    ' below.
                    nPlaceholders += 1
                End If
                s = sGetNamedSubString(iPos, sMapping, "<", ">")
            End While
            ' Substitution works on a copy of the template, one placeholder at a time in the order
            ' they were found.
            s = sMapping
            For n = 0 To nPlaceholders - 1
                If sMapProps(n) Is Nothing Then
                    sMappedValue = ""
                Else
                    ' Read through the cache, so placeholders can use values produced by earlier
                    ' rules in the same pass.
                    sMappedValue = PropertiesIntern.GetProperty(oDocument, sMapColls(n), sMapProps(n))
                End If
                If sMappedValue IsNot Nothing Then
                    If iValuePart(n) = 1 Then
                        ' For "M6 - DIN 933" this yields "M6".
                        sMappedValue = sMappedValue.Split("-"c)(0).Trim()
                    End If
                    ' Without a "-", (STDP1) keeps the whole trimmed value, and so does (STDP2), as
                    ' IndexOf returns -1.
                    If iValuePart(n) = 2 Then
                        ' For "M6 - DIN 933" this yields "DIN 933".
                        sMappedValue = sMappedValue.Substring(sMappedValue.IndexOf("-"c) + 1).Trim()
                    End If
                End If
                If sMappedValue IsNot Nothing Then
                    s = sReplaceNamedSubString(s, sMapNames(n), sMappedValue, "<", ">")
                Else
                    ' One unresolved placeholder discards the whole result, so CalculateMapping
                    ' leaves the destination unchanged.
                    s = Nothing
                    Exit For
                End If
            Next
            ret = s
        Else
            ret = ""
        End If
        Return ret
    End Function
#End Region

#Region "Data Containers"
    ''' <summary>
    ''' List of all properties collected in a sorted list
    ''' </summary>
    Friend Class CPropertiesIntern
        Implements System.Collections.IEnumerable
        'Collection and name of a propertie
        'Property value
        Private _PropertiesList As New SortedList(Of String, CProperty)

        ''' <summary>
        ''' reset all internal data to begin again with initial values.
        ''' </summary>
        Public Sub Clear()
            ' The list is emptied, so the next pass reads every property again from its document.
            For Each pi As CProperty In _PropertiesList.Values
                pi = Nothing
            Next
            _PropertiesList.Clear()
        End Sub

        ''' <summary>
        ''' Changes only entries already cached; an unknown key is ignored without error.
        ''' </summary>
        Public Sub SetPropertyValue(ByVal sCollection As String, ByVal sPropertyName As String, ByVal sValue As String)
            Dim key As String = CProperty.Key(sCollection, sPropertyName)
            If _PropertiesList.ContainsKey(key) Then
                With _PropertiesList.Item(key)
                    ' Assigned through CProperty.Value, so change tracking against the loaded
                    ' value applies.
                    .Value = sValue
                End With
            End If
        End Sub
        ''' <summary>
        ''' Get the Original Value before any change will happen.
        ''' </summary>
        ''' <param name="oDocument">the SolidEdge Docuent, if a target must be changed.</param>
        ''' <param name="sCollection">Collection (thr PropertySet) of property</param>
        ''' <param name="sPropertyName">Name of property</param>
        ''' <returns>the actial value</returns>
        Public Function GetTargetProperty(ByVal oDocument As Object, _
ByVal sCollection As String, ByVal sPropertyName As String) As String
            ' Precondition: the key must be cached afterwards, so either a document is passed or
            ' the property was read before; otherwise Item throws KeyNotFoundException.
            Dim sValue As String
            sValue = GetProperty(oDocument, sCollection, sPropertyName)
            _PropertiesList.Item(CProperty.Key(sCollection, sPropertyName)).IsMapTarget = True
            Return sValue
        End Function

        ''' <summary>
        ''' Get actual value as cached in internal list. Ask cache if MaterialDeleted is set by an earlier mapping. ALl other cases will get the actual or cached
        ''' value from the model.
        ''' </summary>
        ''' <param name="oDocument">the SolidEdge Docuent, will be used to get a value from file.</param>
        ''' <param name="sCollection">Collection (thr PropertySet) of property</param>
        ''' <param name="sPropertyName">Name of property</param>
        ''' <returns>the actial value from cahce or from model</returns>
        Public Function GetProperty(ByVal oDocument As Object, _
ByVal sCollection As String, ByVal sPropertyName As String) As String

            Dim b1 As Boolean, b2 As Boolean
            ' Convenience overload that discards the changed and target flags.
            Return GetProperty(oDocument, sCollection, sPropertyName, b1, b2)
        End Function


        Public Function GetProperty(ByVal oDocument As Object, _
ByVal sCollection As String, ByVal sPropertyName As String, _
ByRef IsChanged As Boolean, ByRef IsMapTarget As Boolean) As String
            ' Keys are lower-cased, so "Custom|Size" and "custom|size" share one entry.
            Dim key As String = CProperty.Key(sCollection, sPropertyName)
            Dim sValue As String = Nothing

            If oDocument IsNot Nothing Then
                If Not _PropertiesList.ContainsKey(key) Then
                    ' Cache-Miss, read property from document file and cache it
                    _PropertiesList.Add(key, New CProperty(sCollection, sPropertyName))
                    ' MechanicalModeling is not a property set here; its value is the document's
                    ' material name from GetMaterialName.
                    If sCollection.ToUpper = "MECHANICALMODELING" Then
                        sValue = GetMaterialName(CType(oDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument))
                        _PropertiesList.Item(key).Value = sValue
                        IsChanged = False
                        IsMapTarget = False
                    Else
                        With _PropertiesList.Item(key)
                            .Value = VALRETIA.SolidEdge.Basic.SEProperties.GetDocPropertyByName(oDocument, sCollection, sPropertyName)
                            ' A missing Custom property simply yields Nothing, while a missing
                            ' property in any other collection also shows a message box.
                            If .Value Is Nothing And sCollection.ToLower() <> "custom" Then MsgBox("Fehler: Eigenschaft <" & sPropertyName & "> ist unbekannt in <" & sCollection & ">")
                            sValue = .Value
                            IsChanged = False
                            IsMapTarget = False
                        End With
                    End If
                Else
                    ' On a hit, the cached value is returned, including values set by earlier
                    ' rules, together with its flags.
                    With _PropertiesList.Item(key)
                        sValue = .Value
                        IsChanged = .Changed
                        IsMapTarget = .IsMapTarget
                    End With
                End If
            Else
                ' Cache-Hit, n thr saved list read property
                If _PropertiesList.ContainsKey(key) Then
                    With _PropertiesList.Item(key)
                        sValue = .Value
                        IsChanged = .Changed
                        IsMapTarget = .IsMapTarget
                    End With
                End If
            End If
            Return sValue
        End Function
        Public Function SetProperty(ByVal document As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal collection As String, _
            ByVal propertyName As String, ByVal propertyValue As String) As Boolean
            Dim ret As Boolean = False
            ' Without a document nothing can be written, so the call reports failure.
            If document Is Nothing Then
                Return False
            End If
            With document
                If collection.ToUpper = "MECHANICALMODELING" Then
                    ' Material is written through the material table or global parameter, with the
                    ' value trimmed first.
                    ret = Me.SetMaterial(document, propertyValue.Trim())
                Else
                    ' All other collections are written by name through SEProperties, also
                    ' trimmed.
                    ret = VALRETIA.SolidEdge.Basic.SEProperties.SetDocPropertyByName(document, _
                         collection, propertyName, propertyValue.Trim)
                End If
            End With
            Return ret
        End Function

        ''' <summary>
        ''' reading material name from any source: property, not yet changed material name, 
        ''' </summary>
        ''' <param name="seDocument">the actual document</param>
        ''' <returns>material name in doument or new material to set, Nothing if a mapping error occured</returns>
        ''' <remarks>no internal property from MapTable will be used</remarks>
        Private Function GetMaterialName(ByVal seDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As String
            ' Returns the current material, "" when the document is recorded as having its
            ' material deleted, or Nothing when no usable name exists or an exception occurred.
            Dim MaterialName As String = Nothing
            Dim oMatTable As SolidEdgeFramework_VALRETIA.MatTable
            Dim sMaterial As String = Nothing
            Try
                ' Other document types have no material, so Nothing is returned.
                If (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) Or (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument) Then
                    oMatTable = seDocument.Application.GetMaterialTable()
                    oMatTable.GetCurrentMaterialName(seDocument, sMaterial)
                    ' A name listed in MaterialEmptyTexts is treated like no material at all.
                    If Not String.IsNullOrEmpty(sMaterial) AndAlso Not GConfig.GlobalConfigExtended.MaterialEmptyTexts.Contains(sMaterial) Then
                        MaterialName = sMaterial
                    Else
                        Dim p As PropPublisher.DocumentChangeInfo = Nothing
                        ' DocumentChanges is keyed by the lower-cased full file name. Only a
                        ' recorded deletion yields ""; otherwise the Nothing result makes any
                        ' condition or template using material fail as not found.
                        If PropPublisher.DocumentChanges.TryGetValue(seDocument.FullName.ToLower, p) Then
                            If p.MaterialDeleted Then
                                MaterialName = ""
                            End If
                        End If

                    End If
                End If
            Catch ex As Exception
            End Try
            Return MaterialName
        End Function

        Private Function SetMaterial(ByVal seDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal matName As String) As Boolean
            Dim ret As Boolean = False
            ' An empty name is never written and reports failure.
            If matName = "" Then Return ret

            If (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) Or (seDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument) Then
                Dim oMatTable As SolidEdgeFramework_VALRETIA.MatTable
                ' Names listed in MaterialEmptyTexts are not applied from the material table; they
                ' are written directly as the document's material-name global parameter.
                If String.IsNullOrEmpty(matName) OrElse GConfig.GlobalConfigExtended.MaterialEmptyTexts.Contains(matName) Then
                    Try
                        SetMaterialGlobalParam(seDocument, matName)
                        ret = True
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        oMatTable = seDocument.Application.GetMaterialTable
                        ' After a successful apply, the deletion mark is cleared so that
                        ' GetMaterialName reports the real material again.
                        oMatTable.ApplyMaterial(seDocument, matName)
                        ret = True
                        Dim p As PropPublisher.DocumentChangeInfo = Nothing
                        If PropPublisher.DocumentChanges.TryGetValue(seDocument.FullName.ToLower, p) Then
                            p.MaterialDeleted = False
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Set material by directly changing the global parameter. Needed, if no material table and no standard is set in the template.
        ''' </summary>
        Private Sub SetMaterialGlobalParam(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal MatName As String)
            If oDoc Is Nothing Then Exit Sub
            ' Synchronous part and sheet metal types are handled here as well, although
            ' SetMaterial only calls this for the ordered types.
            If oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or _
                 oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
                Try
                    CType(oDoc, SolidEdgePart_VALRETIA.PartDocument).SetGlobalParameter( _
                        SolidEdgePart_VALRETIA.PartGlobalConstants.igPartMaterialName, MatName)
                Catch ex As Exception
                    ' Rethrown so that SetMaterial's handler can report the failure as False.
                    Throw

                End Try
            ElseIf oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or _
                 oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
                Try
                    CType(oDoc, SolidEdgePart_VALRETIA.SheetMetalDocument).SetGlobalParameter( _
                        SolidEdgePart_VALRETIA.SheetMetalGlobalConstants.igSheetMetalMaterialName, MatName)
                Catch ex As Exception
                    Throw

                End Try
            End If
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Each enumeration gets its own position but shares the live list.
            Return New PropInternEnum(Me._PropertiesList)
        End Function
    End Class

    ''' <summary>
    ''' Index-based enumerator over the sorted values. It does no version check, so the list must
    ''' not change while it is being iterated.
    ''' </summary>
    Public Class PropInternEnum
        Implements System.Collections.IEnumerator
        Friend _PropertiesList As SortedList(Of String, CProperty)
        Private position As Integer = -1

        Public Sub New(ByVal list As SortedList(Of String, CProperty))
            Me._PropertiesList = list
        End Sub
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            position += 1
            ' Advances first, so the first MoveNext moves from -1 to the first entry.
            Return position < Me._PropertiesList.Count
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            position = -1
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' Reads by index from the live Values view of the list.
                    Return Me._PropertiesList.Values(position)
                Catch ex As IndexOutOfRangeException
                    Throw New InvalidOperationException()
                End Try
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Cached value of one document property. It tracks the first loaded value, the current value
    ''' and whether they differ, which decides what SavePropertiesToFile writes.
    ''' </summary>
    Friend Class CProperty
        Private _PropCollection As String
        Private _PropName As String
        Private _Value As String
        Private _OldValue As String
        Private _Changed As Boolean = False
        Private _ValueInitialized As Boolean
        Private _IsMapTarget As Boolean = False
        Private Sub New()
            _ValueInitialized = False
        End Sub
        Public Sub New(ByVal PropCollection As String, ByVal PropertyName As String)
            Me.New()
            _PropCollection = PropCollection
            _PropName = PropertyName
            _Value = Nothing
            ' OldValue stays Nothing until the first non-Nothing value is assigned.
            _OldValue = Value
        End Sub

        Friend Property PropCollection() As String
            Get
                Return _PropCollection
            End Get
            Set(ByVal Value As String)
                _PropCollection = Value
            End Set
        End Property
        Friend Property PropName() As String
            Get
                Return _PropName
            End Get
            Set(ByVal Value As String)
                _PropName = Value
            End Set
        End Property
        Friend Property Value() As String
            Get
                Return _Value
            End Get
            Set(ByVal inVal As String)
                ' The first assignment only records the loaded value. For example, loading "A" and
                ' then setting "B" marks the entry Changed with OldValue "A"; setting "A" again
                ' keeps Changed True, so the entry is still written.
                If Me._ValueInitialized Then
                    ' Initialisiert, also Änderung ermitteln
                    If Me._Changed Then
                        ' Immer ersetzen auch mit Leer
                        _Value = inVal
                    Else
                        ' Hat sich das Attribut geändert?
                        If inVal Is Nothing Then
                            ' inVal ist Nothing, also nichts tun
                        ElseIf _Value <> inVal Then
                            ' geändert, gemerktes Attribut ersetzen und Status setzen
                            _Changed = True
                            ' VB string comparison treats Nothing as "", so assigning "" to a
                            ' property loaded as Nothing is not a change.
                            _Value = inVal
                        End If
                    End If
                Else
                    ' Neuinitialisierung, was nur einmal passiert
                    _ValueInitialized = True
                    ' A Nothing first value still counts as initialized, so the next non-empty
                    ' value is tracked as a change.
                    If inVal Is Nothing Then
                        ' inVal ist Nothing, also nichts tun
                    Else
                        _Value = inVal
                        _OldValue = inVal
                    End If
                    ' A freshly loaded value is never marked as changed.
                    _Changed = False
                End If
            End Set
        End Property
        ''' <summary>
        ''' The value seen at the first assignment, used in the log when changes are written.
        ''' </summary>
        Friend ReadOnly Property OldValue() As String
            Get
                Return _OldValue
            End Get
        End Property
        Friend Property IsMapTarget() As Boolean
            Get
                Return _IsMapTarget
            End Get
            Set(ByVal value As Boolean)
                _IsMapTarget = value
            End Set
        End Property

        ''' <summary>
        ''' Once True, it stays True for the life of the entry; only clearing the cache resets it.
        ''' </summary>
        Friend ReadOnly Property Changed() As Boolean
            Get
                Return _Changed
            End Get
        End Property
        ''' <summary>
        ''' Same format as Key, but it returns Nothing when the collection or name is missing.
        ''' </summary>
        Friend ReadOnly Property GetKey() As String
            Get
                If Not _PropCollection Is Nothing And Not _PropName Is Nothing Then
                    Return _PropCollection.ToLower + "|" + _PropName.ToLower
                End If
                Return Nothing
            End Get
        End Property
        Friend Shared Function Key(ByVal PropCollection As String, ByVal PropertyName As String) As String
            ' Lower-casing both parts makes lookups case-insensitive for collection and property
            ' names.
            Return PropCollection.ToLower + "|" + PropertyName.ToLower
        End Function
    End Class

    ''' <summary>
    ''' One parsed mapping rule. The key fields describe the condition, Dest* the property to write,
    ''' and Mapping the template of &lt;...&gt; placeholders.
    ''' </summary>
    Private Class CMapping
        Public Enum ECompare
            NoCompare
            CompareExists
            CompareConstant
            CompareOtherProperty
        End Enum
        Public KeyColl, KeyProp As String
        Public KeyValue As String
        Public KeyCompareColl, KeyCompareProp As String
        ''' <summary>
        ''' A rule with a key but no value or "{==}" part only tests whether the key exists.
        ''' </summary>
        Public CompareMode As ECompare = ECompare.CompareExists
        ''' <summary>
        ''' Applied to the final comparison result, including the cases where a property is not
        ''' found.
        ''' </summary>
        Public NegateCondition As Boolean = False
        ''' <summary>
        ''' When set and the key was found in the last pass, UserDialogWished returns False.
        ''' </summary>
        Public NoDialogWhenKeyFound As Boolean
        ''' <summary>
        ''' False when the key or the destination could not be parsed; such a mapping never runs.
        ''' </summary>
        Public IsValid As Boolean

        Public DestColl, DestProp As String
        ''' <summary>
        ''' -1 when the dialog is disabled or the rule is invalid, as it is only set for valid
        ''' rules.
        ''' </summary>
        Public PropFieldIndex As Integer
        Public Mapping As String ' "<Document Description>:<Custom|TheMaterialName>"

    End Class

    Private Structure UserReplaces
        Public FromUserName As String
        Public ToUserName As String
    End Structure

#End Region

End Module
