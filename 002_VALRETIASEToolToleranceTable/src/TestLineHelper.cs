using System.Collections.Generic;
using SolidEdgeDraft_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;
using VALRETIA.Framework.Geometry;

namespace VALRETIA.SETool.ToleranceTable
{
		/// <summary>
		/// Draws areas as lines on the active sheet, to follow the search by eye. While test lines
		/// are disabled, nothing is drawn or deleted.
		/// </summary>
		internal static class TestLineHelper
		{
				private static readonly List<Line2d> drawnLines = new List<Line2d>();

				public static bool EnableTestLines { get; set; }

				public static void ShowBox(DraftDocument document, Area2D area)
				{
						if (EnableTestLines)
						{
								Lines2d lines = document.ActiveSheet.Lines2d;
								drawnLines.Add(lines.AddBy2Points(area.XMin, area.YMin, area.XMax, area.YMin));
								drawnLines.Add(lines.AddBy2Points(area.XMax, area.YMin, area.XMax, area.YMax));
								drawnLines.Add(lines.AddBy2Points(area.XMax, area.YMax, area.XMin, area.YMax));
								drawnLines.Add(lines.AddBy2Points(area.XMin, area.YMax, area.XMin, area.YMin));
						}
				}

				public static void ClearLines(DraftDocument document)
				{
						if (EnableTestLines)
						{
								foreach (Line2d line in drawnLines)
								{
										line.Delete();
								}
								drawnLines.Clear();
						}
				}
		}
}
