// A stand-in for the parts of the Solid Edge framework and part API that the add-ins call.
// It is not Solid Edge: documents, properties and materials are plain objects in memory, and the
// host's side (creating, opening and saving documents) is played by the examples and the tests.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace SolidEdgeFramework_VALRETIA
{
	public enum DocumentTypeConstants
	{
		igPartDocument = 1,
		igDraftDocument = 2,
		igAssemblyDocument = 3,
		igSheetMetalDocument = 4,
		igSyncPartDocument = 5,
		igSyncSheetMetalDocument = 6
	}

	public delegate void DocumentEventHandler(object theDocument);

	/// <summary>What the host calls on an add-in when it loads and unloads it.</summary>
	public interface ISolidEdgeAddIn
	{
		void OnConnection(Application application);
		void OnDisconnection();
	}

	public class Application
	{
		private readonly MatTable materialTable;

		/// <summary>Creates the host with the names of its material table.</summary>
		public Application(params string[] materials)
		{
			materialTable = new MatTable(materials);
		}

		public event DocumentEventHandler AfterDocumentOpen;
		public event DocumentEventHandler BeforeDocumentSave;

		public MatTable GetMaterialTable() => materialTable;

		/// <summary>Host's side: opens a document, telling the add-ins afterwards.</summary>
		public void Open(SolidEdgeDocument document) => AfterDocumentOpen?.Invoke(document);

		internal void Save(SolidEdgeDocument document) => BeforeDocumentSave?.Invoke(document);
	}

	public class MatTable
	{
		private readonly List<string> materials;

		internal MatTable(IEnumerable<string> materials)
		{
			this.materials = new List<string>(materials);
		}

		public void GetCurrentMaterialName(object document, ref string materialName)
		{
			materialName = ((SolidEdgeDocument)document).Material ?? "";
		}

		public void ApplyMaterial(object document, string materialName)
		{
			if (!materials.Contains(materialName))
			{
				throw new ArgumentException("The material is not in the material table: " + materialName);
			}
			((SolidEdgeDocument)document).Material = materialName;
		}
	}

	public class SolidEdgeDocument
	{
		protected SolidEdgeDocument(Application application, string fullName, DocumentTypeConstants type)
		{
			Application = application;
			FullName = fullName;
			Type = type;
		}

		public Application Application { get; }
		public string FullName { get; }
		public string Name => Path.GetFileName(FullName);
		public DocumentTypeConstants Type { get; }
		public PropertySets Properties { get; } = new PropertySets();

		/// <summary>Host's side: the material the document carries, null where it has none.</summary>
		public string Material { get; set; }

		/// <summary>Host's side: saves the document, telling the add-ins first.</summary>
		public void Save() => Application.Save(this);
	}

	/// <summary>The named property sets of a document, with a few standard properties.</summary>
	public class PropertySets : IEnumerable
	{
		private readonly List<Properties> sets = new List<Properties>
		{
			new Properties("SummaryInformation", "Title", "Subject", "Author", "Keywords", "Comments"),
			new Properties("ProjectInformation", "Document Number", "Revision", "Project Name"),
			new Properties("Custom")
		};

		public Properties Item(string name) => sets.Find(s => s.Name == name);

		public IEnumerator GetEnumerator() => sets.GetEnumerator();
	}

	public class Properties : IEnumerable
	{
		private readonly List<Property> properties = new List<Property>();

		internal Properties(string name, params string[] standardNames)
		{
			Name = name;
			foreach (string standardName in standardNames)
			{
				Add(standardName, "");
			}
		}

		public string Name { get; }

		public Property Item(string name) => properties.Find(p => p.Name == name);

		public Property Add(string name, object value)
		{
			var property = new Property { Name = name, Value = value };
			properties.Add(property);
			return property;
		}

		public IEnumerator GetEnumerator() => properties.GetEnumerator();
	}

	public class Property
	{
		public string Name { get; internal set; }
		public object Value { get; set; }
	}
}

namespace SolidEdgePart_VALRETIA
{
	using SolidEdgeFramework_VALRETIA;

	public enum PartGlobalConstants
	{
		igPartMaterialName
	}

	public enum SheetMetalGlobalConstants
	{
		igSheetMetalMaterialName
	}

	public class PartDocument : SolidEdgeDocument
	{
		public PartDocument(Application application, string fullName)
			: base(application, fullName, DocumentTypeConstants.igPartDocument)
		{
		}

		/// <summary>The only global parameter here is the material name.</summary>
		public void SetGlobalParameter(PartGlobalConstants parameter, object value) => Material = Convert.ToString(value);
	}

	public class SheetMetalDocument : SolidEdgeDocument
	{
		public SheetMetalDocument(Application application, string fullName)
			: base(application, fullName, DocumentTypeConstants.igSheetMetalDocument)
		{
		}

		public void SetGlobalParameter(SheetMetalGlobalConstants parameter, object value) => Material = Convert.ToString(value);
	}
}
