using System.Runtime.InteropServices;

namespace VALRETIA.SETool.ToleranceTable
{
		internal class ToolBase
		{
				/// <summary>
				/// Releases a COM object. Null and objects that are not COM objects are left alone.
				/// </summary>
				public static void ReleaseCOM(object comObject)
				{
						if (comObject != null && Marshal.IsComObject(comObject))
						{
								Marshal.ReleaseComObject(comObject);
						}
				}
		}
}
