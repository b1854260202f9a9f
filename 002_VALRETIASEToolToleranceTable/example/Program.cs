using System;
using System.Globalization;
using SolidEdgeDraft_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;

namespace VALRETIA.SETool.ToleranceTable
{
		/// <summary>
		/// Plays the host: lays out an A3 sheet in the Solid Edge stand-in and prints where a
		/// tolerance table goes in each corner. Arguments: table width and height in metres.
		/// </summary>
		internal static class Program
		{
				private static void Main(string[] args)
				{
						double width = args.Length > 0 ? double.Parse(args[0], CultureInfo.InvariantCulture) : 0.1;
						double height = args.Length > 1 ? double.Parse(args[1], CultureInfo.InvariantCulture) : 0.04;

						var draft = new DraftDocument(0.42, 0.297);
						Sheet background = draft.ActiveSheet.Background;
						Lines2d lines = background.Lines2d;
						// The frame: 20 mm filing margin on the left, 10 mm elsewhere.
						lines.AddBy2Points(0.02, 0.01, 0.41, 0.01);
						lines.AddBy2Points(0.41, 0.01, 0.41, 0.287);
						lines.AddBy2Points(0.41, 0.287, 0.02, 0.287);
						lines.AddBy2Points(0.02, 0.287, 0.02, 0.01);
						// The title block in the bottom-right corner: its border and one row line.
						lines.AddBy2Points(0.23, 0.065, 0.41, 0.065);
						lines.AddBy2Points(0.23, 0.01, 0.23, 0.065);
						lines.AddBy2Points(0.23, 0.03, 0.41, 0.03);

						// The search reads what lies on the background sheet.
						background.BlockOccurrences.Add(0.05, 0.1, 0.2, 0.25);
						((TextBoxes)background.TextBoxes).Add(0.33, 0.25, 0.4, 0.28);
						((Balloons)background.Balloons).Add(0.03, 0.02, 0.05, 0.04, false);

						Console.WriteLine("A3 sheet 0.42 x 0.297, frame (0.02, 0.01) - (0.41, 0.287)");
						Console.WriteLine("title block lines (0.23, 0.01) - (0.41, 0.065), view (0.05, 0.1) - (0.2, 0.25)");
						Console.WriteLine("text box (0.33, 0.25) - (0.4, 0.28), balloon without leader (0.03, 0.02) - (0.05, 0.04)");
						Console.WriteLine("table {0} x {1}", width, height);
						foreach (TolTablePreferences.TablePosition position in Enum.GetValues(typeof(TolTablePreferences.TablePosition)))
						{
								var properties = new TolTableProperties { SelectPosWPF = position };
								properties.TablePreferences.LineWidth = 0.0005;
								double x = 0.0;
								double y = 0.0;
								AutoDoc.GetAutoDockPosition(draft.ActiveSheet, properties, ref x, ref y, height, width);
								Console.WriteLine(
										"{0,-11} anchor ({1:0.####}, {2:0.####})  offsets: LeftB {3:0.####} BottomL {4:0.####} RightB {5:0.####} BottomR {6:0.####} LeftT {7:0.####} TopL {8:0.####} RightT {9:0.####} TopR {10:0.####}",
										position, x, y, properties.LeftBWPF, properties.BottomLWPF, properties.RightBWPF, properties.BottomRWPF,
										properties.LeftTWPF, properties.TopLWPF, properties.RightTWPF, properties.TopRWPF);
						}
				}
		}
}
