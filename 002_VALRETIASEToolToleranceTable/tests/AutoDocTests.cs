/*
 * Checks where AutoDoc.GetAutoDockPosition anchors a 0.1 by 0.04 table on an A3 draft, and which
 * offsets it stores. Each test builds a draft and puts frame lines, groups, blocks, text boxes or
 * balloons on it, mostly on the background. It then asks for one corner through Place and compares
 * the anchor. The last test calls GetDrawingRect directly to check how a frame is found.
 */
using SolidEdgeDraft_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;
using Xunit;
using Position = VALRETIA.SETool.ToleranceTable.TolTablePreferences.TablePosition;

namespace VALRETIA.SETool.ToleranceTable
{
		public class AutoDocTests
		{
				private const double Width = 0.42;
				private const double Height = 0.297;
				private const double LineWidth = 0.0005;

				/// <summary>
				/// Each side of the rectangle is drawn as one line, running round from (x1, y1).
				/// </summary>
				private static void AddFrame(Lines2d lines, double x1, double y1, double x2, double y2)
				{
						lines.AddBy2Points(x1, y1, x2, y1);
						lines.AddBy2Points(x2, y1, x2, y2);
						lines.AddBy2Points(x2, y2, x1, y2);
						lines.AddBy2Points(x1, y2, x1, y1);
				}

				/// <summary>An A3 draft whose background holds the frame (0.02, 0.01) - (0.41, 0.287).</summary>
				private static DraftDocument FramedDraft()
				{
						var draft = new DraftDocument(Width, Height);
						AddFrame(draft.ActiveSheet.Background.Lines2d, 0.02, 0.01, 0.41, 0.287);
						return draft;
				}

				/// <summary>
				/// The anchor starts at (-1, -1), so an anchor the call never writes fails the
				/// assertions. The call takes the height before the width, here 0.04 then 0.1.
				/// </summary>
				private static double[] Place(DraftDocument draft, Position position, out TolTableProperties properties)
				{
						properties = new TolTableProperties { SelectPosWPF = position };
						properties.TablePreferences.LineWidth = LineWidth;
						double x = -1.0;
						double y = -1.0;
						AutoDoc.GetAutoDockPosition(draft.ActiveSheet, properties, ref x, ref y, 0.04, 0.1);
						return new[] { x, y };
				}

				private static double[] Place(DraftDocument draft, Position position)
				{
						return Place(draft, position, out _);
				}

				/// <summary>
				/// Nine decimal places let sums of metres that differ only by floating-point
				/// rounding still pass.
				/// </summary>
				private static void AssertPoint(double x, double y, double[] point)
				{
						Assert.Equal(x, point[0], 9);
						Assert.Equal(y, point[1], 9);
				}

				[Theory]
				[InlineData(Position.BottomLeft, 0.02, 0.01, 0)]
				[InlineData(Position.BottomRight, 0.41, 0.01, 2)]
				[InlineData(Position.TopLeft, 0.02, 0.287, 4)]
				[InlineData(Position.TopRight, 0.41, 0.287, 6)]
				public void EachCornerOfTheBackgroundFrameTakesTheTableAndStoresItsOffsets(Position position, double x, double y, int firstOffset)
				{
						AssertPoint(x, y, Place(FramedDraft(), position, out TolTableProperties p));

						// Each corner owns one pair of indices, in enum order: BottomLeft 0 and 1,
						// BottomRight 2 and 3, TopLeft 4 and 5, TopRight 6 and 7.
						double[] offsets = { p.LeftBWPF, p.BottomLWPF, p.RightBWPF, p.BottomRWPF, p.LeftTWPF, p.TopLWPF, p.RightTWPF, p.TopRWPF };
						double[] expected = new double[8];
						// Left and bottom offsets are the anchor itself, right and top ones the distance to the sheet edge.
						expected[firstOffset] = firstOffset % 4 == 0 ? x : Width - x;
						// For TopRight at (0.41, 0.287), index 6 expects 0.42 - 0.41 = 0.01 and
						// index 7 expects 0.297 - 0.287 = 0.01.
						expected[firstOffset + 1] = firstOffset < 4 ? y : Height - y;
						// All other offsets must stay 0, so the call may write only the chosen
						// corner's pair.
						for (int i = 0; i < 8; i++)
						{
								Assert.Equal(expected[i], offsets[i], 9);
						}
				}

				[Fact]
				public void FrameIsFoundInAGroupWhenTheBackgroundLinesFormNone()
				{
						var draft = new DraftDocument(Width, Height);
						// This single line along the bottom edge closes no frame, so the frame has
						// to be found inside the group.
						draft.ActiveSheet.Background.Lines2d.AddBy2Points(0.0, 0.0, 0.42, 0.0);
						AddFrame(((Groups)draft.ActiveSheet.Background.Groups).Add().Lines2d, 0.03, 0.02, 0.4, 0.28);

						AssertPoint(0.03, 0.02, Place(draft, Position.BottomLeft));
				}

				[Fact]
				public void FrameIsFoundInASheetSizedBlockThatThenReservesNothing()
				{
						var draft = new DraftDocument(Width, Height);
						BlockOccurrences blocks = draft.ActiveSheet.Background.BlockOccurrences;
						// A table at (0.02, 0.01) spans up to y 0.05, so this block only touches
						// its top edge and does not overlap it.
						blocks.Add(0.05, 0.05, 0.1, 0.1);
						AddFrame(blocks.Add(0.0, 0.0, Width, Height).BlockView.Lines2d, 0.02, 0.01, 0.41, 0.287);

						AssertPoint(0.02, 0.01, Place(draft, Position.BottomLeft));
				}

				[Fact]
				public void WithoutVisibleBackgroundTheWholeSheetIsTheDrawingArea()
				{
						DraftDocument draft = FramedDraft();
						// With the background hidden, its frame no longer counts, so the TopRight
						// anchor is the sheet corner (0.42, 0.297).
						draft.ActiveSheet.BackgroundVisible = false;

						AssertPoint(Width, Height, Place(draft, Position.TopRight));
				}

				[Fact]
				public void ReservedAreasPushTheTableSideways()
				{
						DraftDocument draft = FramedDraft();
						Sheet background = draft.ActiveSheet.Background;
						// Title block lines (border and a row) in the bottom-right corner, a view at the top left, a text box
						// at the top right and a balloon without leader at the bottom left.
						background.Lines2d.AddBy2Points(0.23, 0.065, 0.41, 0.065);
						background.Lines2d.AddBy2Points(0.23, 0.01, 0.23, 0.065);
						background.Lines2d.AddBy2Points(0.23, 0.03, 0.41, 0.03);
						background.BlockOccurrences.Add(0.05, 0.1, 0.2, 0.25);
						((TextBoxes)background.TextBoxes).Add(0.33, 0.25, 0.4, 0.28);
						var balloons = (Balloons)background.Balloons;
						balloons.Add(0.03, 0.02, 0.05, 0.04, false);
						// A balloon with a leader reserves nothing.
						balloons.Add(0.1, 0.02, 0.12, 0.04, true);

						// The table moves right to x 0.05, where the balloon without a leader
						// ends. It then spans 0.05 to 0.15 and covers the leader balloon, so that
						// balloon must be ignored.
						AssertPoint(0.05, 0.01, Place(draft, Position.BottomLeft));
						// The title block's left line at x 0.23 becomes the right edge, so the
						// table spans 0.13 to 0.23.
						AssertPoint(0.23, 0.01, Place(draft, Position.BottomRight));
						// The view ends at x 0.2, so the table spans 0.2 to 0.3 and stays clear of
						// the text box from 0.33.
						AssertPoint(0.2, 0.287, Place(draft, Position.TopLeft));
						// The text box starts at x 0.33, so the table spans 0.23 to 0.33 below the
						// frame top 0.287.
						AssertPoint(0.33, 0.287, Place(draft, Position.TopRight));
				}

				[Theory]
				[InlineData(Position.BottomLeft, 0.02, 0.06)]
				[InlineData(Position.TopLeft, 0.02, 0.24)]
				public void WhenSidewaysLeavesTheFrameTheTableMovesUpOrDown(Position position, double x, double y)
				{
						DraftDocument draft = FramedDraft();
						// Moving sideways past x 0.35 would need x up to 0.45, beyond the frame's
						// 0.41. The table therefore sits above the bottom block (y 0.06) or ends
						// below the top block (y 0.24).
						draft.ActiveSheet.Background.BlockOccurrences.Add(0.02, 0.01, 0.35, 0.06);
						draft.ActiveSheet.Background.BlockOccurrences.Add(0.02, 0.24, 0.35, 0.287);

						AssertPoint(x, y, Place(draft, position));
				}

				[Fact]
				public void DrawingRectNeedsAllFourSidesAndTakesTheInnerLinesOfADoubleFrame()
				{
						var lines = new Lines2d();
						AddFrame(lines, 0.005, 0.005, 0.415, 0.292);
						AddFrame(lines, 0.02, 0.01, 0.41, 0.287);

						// Both frames are closed, and the inner one is expected as the result.
						MyRectangle rect = AutoDoc.GetDrawingRect(lines, Width, Height, 0.5);
						Assert.Equal(new[] { 0.02, 0.01, 0.41, 0.287 }, new[] { rect.XMin, rect.YMin, rect.XMax, rect.YMax });

						var threeSides = new Lines2d();
						threeSides.AddBy2Points(0.02, 0.01, 0.41, 0.01);
						threeSides.AddBy2Points(0.41, 0.01, 0.41, 0.287);
						threeSides.AddBy2Points(0.41, 0.287, 0.02, 0.287);
						// Three sides close no rectangle, so no result is returned.
						Assert.Null(AutoDoc.GetDrawingRect(threeSides, Width, Height, 0.5));
				}
		}
}
