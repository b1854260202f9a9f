/*
 * Picks the corner position for a tolerance table on a Solid Edge draft sheet so that it avoids
 * existing content. GetAutoDockPosition looks for a drawing frame on the sheet background. It
 * tries the background's loose lines first, then lines inside groups, then lines inside
 * sheet-sized blocks, using GetDrawingRect each time. If a frame is found, it collects blocks,
 * text boxes, frame lines and plain balloons as reserved rectangles, wrapped as MyRectangle.
 * GetStartPosition then shifts the table's wished rectangle away from those reserved rectangles.
 * The static DraftDoc is set in GetAutoDockPosition and read by GetStartPosition for its test-line
 * calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using SolidEdgeDraft_VALRETIA;
using SolidEdgeFramework_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;
using VALRETIA.Framework.Geometry;

namespace VALRETIA.SETool.ToleranceTable
{
		/// <summary>
		/// Axis-aligned bounding area built from the points passed to AddPoint. Each draft-object
		/// constructor takes two opposite corners from the object. If the Solid Edge call throws,
		/// the exception is swallowed and the rectangle keeps only the points added before the
		/// failure.
		/// </summary>
		internal class MyRectangle : Area2D
		{
				public MyRectangle()
				{
				}


				public MyRectangle(Area2D a)
				{
						AddArea(a);
				}


				/// <summary>
				/// The two corners are added as points, so the rectangle spans from (xmin, ymin) to
				/// (xmax, ymax).
				/// </summary>
				public MyRectangle(double xmin, double ymin, double xmax, double ymax)
				{
						AddPoint(xmin, ymin);
						AddPoint(xmax, ymax);
				}


				public MyRectangle(BlockOccurrence BOcc)
				{
						if (BOcc != null)
						{
								try
								{
										double x1 = 0.0;
										double y1 = 0.0;
										double x2 = 0.0;
										double y2 = 0.0;

										BOcc.Range(ref x1, ref y1, ref x2, ref y2);
										AddPoint(x1, y1);
										AddPoint(x2, y2);

								}
								catch (Exception)
								{

								}
						}
				}


				public MyRectangle(SolidEdgeFrameworkSupport_VALRETIA.TextBox TBox)
				{
						if (TBox != null)
						{
								try
								{
										double x1 = 0.0;
										double y1 = 0.0;
										double x2 = 0.0;
										double y2 = 0.0;
										double z = 0.0;
										KeyPointType kpType = 0;
										int countOfSubGuideSegments = 0;

										// Key points 0 and 4 are used as two opposite corners of
										// the text box; z, kpType and the segment count are read
										// but ignored.
										TBox.GetKeyPoint(0, ref x1, ref y1, ref z, ref kpType, ref countOfSubGuideSegments);
										AddPoint(x1, y1);
										TBox.GetKeyPoint(4, ref x2, ref y2, ref z, ref kpType, ref countOfSubGuideSegments);
										AddPoint(x2, y2);

								}
								catch (Exception)
								{

								}
						}
				}

				public MyRectangle(SolidEdgeFrameworkSupport_VALRETIA.Balloon Balln)
				{
						if (Balln != null)
						{
								try
								{
										double x1 = 0.0;
										double y1 = 0.0;
										double x2 = 0.0;
										double y2 = 0.0;

										Balln.Range(ref x1, ref y1, ref x2, ref y2);
										AddPoint(x1, y1);
										AddPoint(x2, y2);

								}
								catch (Exception)
								{

								}
						}
				}


				public MyRectangle(SolidEdgeFrameworkSupport_VALRETIA.Line2d Line)
				{
						if (Line != null)
						{
								try
								{
										double x1 = 0.0;
										double y1 = 0.0;
										double x2 = 0.0;
										double y2 = 0.0;

										Line.Range(ref x1, ref y1, ref x2, ref y2);
										AddPoint(x1, y1);
										AddPoint(x2, y2);

								}
								catch (Exception)
								{

								}
						}
				}


				/// <summary>
				/// Grows the rectangle along one axis only. A horizontal line adds its start Y at
				/// the current XMin, and a vertical line adds its start X at the current YMin, so
				/// the other axis is left unchanged. The rectangle must already hold a point;
				/// GetDrawingRect seeds it with the page centre for this reason.
				/// </summary>
				public void AddLine(SolidEdgeFrameworkSupport_VALRETIA.Line2d Line, bool IsHorizontal)
				{
						double x1 = 0.0;
						double y1 = 0.0;
						double x2 = 0.0;
						double y2 = 0.0;

						if (Line != null)
						{
								try
								{

										Line.Range(ref x1, ref y1, ref x2, ref y2);
										if (IsHorizontal)
										{
												AddPoint(XMin, y1);
										}
										else
										{
												AddPoint(x1, YMin);
										}

								}
								catch (Exception)
								{

								}

						}
				}
		}


		internal sealed class AutoDoc
		{
				/// <summary>
				/// Shared with GetStartPosition for the TestLineHelper calls. It is assigned only
				/// when the sheet background is visible.
				/// </summary>
				private static DraftDocument DraftDoc;

				/// <summary>
				/// A block counts as a frame candidate when its width and height are each at least
				/// 80% of the sheet's.
				/// </summary>
				private static double BlockSizeThreshold = 0.8;

				/// <summary>
				/// A border line must be at least half the sheet width (horizontal) or half the
				/// sheet height (vertical) long.
				/// </summary>
				private static double BorderLineLengthThreshold = 0.5;

				/// <summary>
				/// Returns through xStart/yStart the table corner that matches the chosen position.
				/// It also writes the distance from the nearest sheet edges into the matching
				/// properties fields. Without a visible background, or if no frame is found, the
				/// whole sheet is the drawing area and the reserved list stays empty.
				/// </summary>
				public static void GetAutoDockPosition(Sheet workSheet, TolTableProperties properties, ref double xStart, ref double yStart, double tblHeight, double tblWidth)
				{
						SheetSetup setup = null;
						Sheet workingSheet = null;
						Lines2d lines = null;
						BlockOccurrences BOccs = null;
						TextBoxes textBoxes = null;
						Balloons balloons = null;

						TolTablePreferences.TablePosition positions = properties.SelectPosWPF;
						bool frameFound = false;
						// One-based index of the block whose view holds the frame. 0 means none,
						// so no block is skipped later.
						int exclBlk = 0;

						List<MyRectangle> reservedRects = new List<MyRectangle>();

						MyRectangle drawingArea = null;
						MyRectangle wishedArea;
						MyRectangle setStartPos;

						// We search the drawing area

						if (workSheet.BackgroundVisible)
						{
								workingSheet = workSheet.Background;

								DraftDoc = (DraftDocument)workSheet.Document;

								lines = workingSheet.Lines2d;

								setup = workingSheet.SheetSetup;

								if (lines.Count > 0)
								{
										// A frame found in the background's own lines leaves
										// frameFound false at this point; the else branch below
										// sets it to true.
										drawingArea = GetDrawingRect(lines, setup.SheetWidth, setup.SheetHeight, BorderLineLengthThreshold);
								}

								if (drawingArea == null)
								{
										ToolBase.ReleaseCOM(lines);
										lines = null;
										Groups groups = (Groups)workingSheet.Groups;
										Group thegroup = null;
										// Only the first group whose lines form a complete frame
										// is used; its lines collection is kept and not released.
										for (int i = 1; i <= groups.Count; i++)
										{
												thegroup = groups.Item(i);

												lines = thegroup.Lines2d;

												if (lines.Count > 0)
												{
														drawingArea = GetDrawingRect(lines, setup.SheetWidth, setup.SheetHeight, BorderLineLengthThreshold);
														// The reserved-area collection below runs only
														// when a frame was found.
														frameFound = drawingArea != null;
														if (frameFound)
														{
																break;
														}
												}

												ToolBase.ReleaseCOM(lines);
												lines = null;

												ToolBase.ReleaseCOM(thegroup);
										}
										ToolBase.ReleaseCOM(thegroup);

										ToolBase.ReleaseCOM(groups);

										// Check blocks as big as the sheet for a frame

										if (!frameFound)
										{
												BOccs = workingSheet.BlockOccurrences;
												BlockOccurrence BOcc = null;
												for (int j = 1; j <= BOccs.Count; j++)
												{
														BOcc = BOccs.Item(j);
														var ViewSize = new MyRectangle(BOcc);

														if (ViewSize.Width >= setup.SheetWidth * BlockSizeThreshold && ViewSize.Height >= setup.SheetHeight * BlockSizeThreshold)
														{

																// This is a block with size comparable to a sheet. We check for a
																// frame inside this block

																lines = BOcc.BlockView.Lines2d;
																drawingArea = GetDrawingRect(lines, setup.SheetWidth, setup.SheetHeight, BorderLineLengthThreshold);
																frameFound = drawingArea != null;
																if (frameFound)
																{
																		// Remembered so that the frame block itself is not
																		// added as a reserved area below.
																		exclBlk = j;
																		break;
																}
																else
																{
																		ToolBase.ReleaseCOM(lines);
																		lines = null;
																}
														}

														ToolBase.ReleaseCOM(BOcc);
												}

												ToolBase.ReleaseCOM(lines);
												lines = null;
												ToolBase.ReleaseCOM(BOcc);
										}
								}
								else
								{
										frameFound = true;
								}
						}

						// Now we know if there's a drawing area. We get the reserved areas of the drawing


						TestLineHelper.EnableTestLines = false;

						if (frameFound)
						{

								TestLineHelper.ShowBox(DraftDoc, drawingArea);
								TestLineHelper.ClearLines(DraftDoc);

								// The frame is not consulted again at this point. Blocks and
								// balloons are reserved when they merely overlap the drawing area
								// (not wholly outside), while text boxes and lines must lie fully
								// inside it.
								BOccs = workingSheet.BlockOccurrences;

								for (int i = 1; i <= BOccs.Count; i++)
								{
										if (i != exclBlk)
										{
												BlockOccurrence BOcc = BOccs.Item(i);
												var ViewSize = new MyRectangle(BOcc);
												if (!drawingArea.IsAreaOutside(ViewSize))
												{
														reservedRects.Add(ViewSize);
												}
												ToolBase.ReleaseCOM(BOcc);
										}
								}

								textBoxes = (TextBoxes)workingSheet.TextBoxes;
								foreach (SolidEdgeFrameworkSupport_VALRETIA.TextBox textBox in textBoxes)
								{
										var textBoxRect = new MyRectangle(textBox);
										if (drawingArea.IsAreaInside(textBoxRect))
										{
												reservedRects.Add(textBoxRect);
										}
										ToolBase.ReleaseCOM(textBox);
								}

								// lines still refers to the collection the frame came from, so
								// long lines inside the frame are reserved. After a loose-line
								// frame is found it is not released, and on the group and block
								// paths it is held for this reason.
								if (lines != null)
								{
										foreach (Line2d line in lines)
										{
												var rectLine = new MyRectangle(line);
												if (drawingArea.IsAreaInside(rectLine))
												{
														reservedRects.Add(rectLine);
												}
												ToolBase.ReleaseCOM(line);
										}
								}

								balloons = (Balloons)workingSheet.Balloons;
								if (balloons != null)
								{
										foreach (Balloon balloon in balloons)
										{
												// Only balloons with Callout 1 and no leader are
												// treated as reserved.
												if (balloon.Callout == 1 && !balloon.Leader)
												{
														var balloonRect = new MyRectangle(balloon);
														if (!drawingArea.IsAreaOutside(balloonRect))
														{
																reservedRects.Add(balloonRect);
														}
												}
												ToolBase.ReleaseCOM(balloon);
										}
								}

						}
						else
						{
								setup = workSheet.SheetSetup;
								// Fallback: the full sheet from (0, 0) is the drawing area, and
								// reservedRects stays empty.
								drawingArea = new MyRectangle(0.0, 0.0, setup.SheetWidth, setup.SheetHeight);

						}

						// calculate wished area and get startPosition

						switch (positions)
						{
								case TolTablePreferences.TablePosition.BottomLeft:
										{

												// The wished area sits in the chosen corner of the
												// drawing area. The two flags given to
												// GetStartPosition tell it which way to push the
												// table away from that corner.
												wishedArea = new MyRectangle(drawingArea.XMin, drawingArea.YMin, drawingArea.XMin + tblWidth, drawingArea.YMin + tblHeight);
												setStartPos = GetStartPosition(true, true, drawingArea, wishedArea, reservedRects, properties.TablePreferences.LineWidth);
												xStart = setStartPos.XMin;
												yStart = setStartPos.YMin;
												properties.LeftBWPF = xStart;
												properties.BottomLWPF = yStart;

												break;
										}

								case TolTablePreferences.TablePosition.BottomRight:
										{

												wishedArea = new MyRectangle(drawingArea.XMax - tblWidth, drawingArea.YMin, drawingArea.XMax, drawingArea.YMin + tblHeight);
												setStartPos = GetStartPosition(false, true, drawingArea, wishedArea, reservedRects, properties.TablePreferences.LineWidth);
												xStart = setStartPos.XMax;
												yStart = setStartPos.YMin;
												// Stored as a distance from the right sheet edge.
												// For example, a sheet width of 0.42 and xStart 0.40
												// give 0.02.
												properties.RightBWPF = setup.SheetWidth - xStart;
												properties.BottomRWPF = yStart;

												break;
										}

								case TolTablePreferences.TablePosition.TopLeft:
										{

												wishedArea = new MyRectangle(drawingArea.XMin, drawingArea.YMax - tblHeight, drawingArea.XMin + tblWidth, drawingArea.YMax);
												setStartPos = GetStartPosition(true, false, drawingArea, wishedArea, reservedRects, properties.TablePreferences.LineWidth);
												xStart = setStartPos.XMin;
												yStart = setStartPos.YMax;
												properties.LeftTWPF = xStart;
												// Stored as a distance from the top sheet edge. The
												// background's setup is read here when a frame was
												// found, and the sheet's own setup otherwise.
												properties.TopLWPF = setup.SheetHeight - yStart;

												break;
										}

								case TolTablePreferences.TablePosition.TopRight:
										{

												wishedArea = new MyRectangle(drawingArea.XMax - tblWidth, drawingArea.YMax - tblHeight, drawingArea.XMax, drawingArea.YMax);
												setStartPos = GetStartPosition(false, false, drawingArea, wishedArea, reservedRects, properties.TablePreferences.LineWidth);
												xStart = setStartPos.XMax;
												yStart = setStartPos.YMax;
												properties.RightTWPF = setup.SheetWidth - xStart;
												properties.TopRWPF = setup.SheetHeight - yStart;

												break;
										}

						}

						TestLineHelper.ClearLines(DraftDoc);

						// Release all COM-Objects

						ToolBase.ReleaseCOM(workingSheet);
						ToolBase.ReleaseCOM(setup);
						ToolBase.ReleaseCOM(textBoxes);
						ToolBase.ReleaseCOM(lines);
						ToolBase.ReleaseCOM(BOccs);
						ToolBase.ReleaseCOM(balloons);
				}


				/// <summary>
				/// Repeats passes over the reserved list until a pass finds no intersection or the
				/// search leaves the drawing area. At the first intersecting area, the rectangle is
				/// first pushed sideways past that area. If that leaves the drawing area, the
				/// search drops back to the starting column (tempWishedRect) and moves one step up
				/// or down past the area instead. After either move the pass restarts, so earlier
				/// areas are checked again against the new spot.
				/// </summary>
				private static MyRectangle GetStartPosition(bool MoveRight, bool MoveUp, MyRectangle DrawingArea, MyRectangle WishedArea, List<MyRectangle> ReservedAreaList, double lineWidth)
				{
						bool blnAreaInList = false;
						bool blnEndOfProc = false;
						bool loopSearch = true;
						bool blnSwitchX = false;
						bool blnSwitchY = false;
						// tempWishedRect keeps the column start for the current row. wishedRect is
						// the candidate that moves sideways within that row.
						var tempWishedRect = new MyRectangle(WishedArea);
						var wishedRect = new MyRectangle(tempWishedRect);

						TestLineHelper.ShowBox(DraftDoc, wishedRect);

						while (loopSearch)
						{

								blnAreaInList = false;

								foreach (MyRectangle Area in ReservedAreaList)
								{

										TestLineHelper.ShowBox(DraftDoc, Area);

										if (Area.AreaIntersects(wishedRect))
										{
												blnAreaInList = true;
												double MoveBy;
												if (MoveRight)
												{
														// For example, Area.XMax 100, wishedRect.XMin 80 and
														// lineWidth 0.5 give MoveBy 20.5, so XMin becomes
														// 100.5. The extra lineWidth keeps a gap while later
														// passes test intersections.
														MoveBy = (Area.XMax - wishedRect.XMin) + lineWidth;
												}
												else
												{
														// For leftward moves the value is negative. It puts
														// wishedRect.XMax lineWidth to the left of the
														// area's XMin.
														MoveBy = Area.XMin - wishedRect.XMax - lineWidth;
												}

												wishedRect.Move(MoveBy, 0.0);

												TestLineHelper.ClearLines(DraftDoc);

												TestLineHelper.ShowBox(DraftDoc, wishedRect);
												if (!DrawingArea.IsAreaInside(wishedRect))
												{
														if (MoveUp)
														{
																// The vertical step is measured from tempWishedRect,
																// not from wishedRect. This resets X to the starting
																// column, so the search goes row by row.
																MoveBy = (Area.YMax - tempWishedRect.YMin) + lineWidth;
														}
														else
														{
																MoveBy = Area.YMin - tempWishedRect.YMax - lineWidth;
														}

														tempWishedRect.Move(0.0, MoveBy);
														wishedRect = new MyRectangle(tempWishedRect);
														if (!DrawingArea.IsAreaInside(wishedRect))
														{
																// The row step left the drawing area too, so the
																// search stops. The returned rectangle is the last
																// candidate, which still intersects and lies
																// outside.
																blnEndOfProc = true;
														}
														else
														{
																// Good position
																blnSwitchX = false;
																blnSwitchY = true;
																break;

														}
												}
												else
												{
														// Good position
														blnSwitchX = true;
														break;

												}
										}
								}

								// Without the blnEndOfProc check, the loop would keep stepping
								// after leaving the drawing area.
								if (blnEndOfProc || !blnAreaInList)
								{
										break;
								}
						}

						TestLineHelper.ClearLines(DraftDoc);

						// Fine tuning, if switch

						if (blnSwitchX)
						{
								if (MoveRight)
								{
										wishedRect.Move(-lineWidth, 0.0);
								}
								else
								{
										wishedRect.Move(lineWidth, 0.0);
								}
						}
						if (blnSwitchY)
						{
								if (MoveUp)
								{
										wishedRect.Move(0.0, -lineWidth);
								}
								else
								{
										wishedRect.Move(0.0, lineWidth);
								}
						}

						return wishedRect;
				}

				/// <summary>
				/// Finds the innermost full-length border lines in each of the four sheet
				/// directions and spans a rectangle between them. It returns null unless all four
				/// sides are found. Lines not kept in a side list are released as soon as they are
				/// classified, and kept lines are released after use.
				/// </summary>
				public static MyRectangle GetDrawingRect(SolidEdgeFrameworkSupport_VALRETIA.Lines2d lines, double pageWidth, double pageHeight, double borderLineLengthThreshold)
				{
						List<Line2d> LinesBottom = new List<Line2d>();
						List<Line2d> LinesLeft = new List<Line2d>();
						List<Line2d> LinesTop = new List<Line2d>();
						List<Line2d> LinesRight = new List<Line2d>();

						for (int i = 1; i <= lines.Count; i++)
						{
								Line2d line = lines.Item(i);
								// The angle is rounded to whole degrees and made absolute, so -90
								// maps to 90 and a full turn rounds to 360. Only exact
								// 0/90/180/270/360 results count, which allows a tolerance of
								// under half a degree.
								int angle = (int)System.Math.Round(System.Math.Abs(line.Angle * 180.0 / System.Math.PI));
								double sx = 0.0;
								double sy = 0.0;
								line.GetStartPoint(ref sx, ref sy);
								switch (angle)
								{
										case 90:
										case 270:
												{
														if (line.Length >= pageHeight * borderLineLengthThreshold)
														{
																// The side is chosen by where the start point falls
																// relative to the page centre. For example, on a
																// 0.42-wide page a vertical line starting at x 0.02
																// goes left and one at 0.41 goes right.
																if (sx < pageWidth / 2.0d)
																{
																		LinesLeft.Add(line);
																}
																else
																{
																		LinesRight.Add(line);
																}
														}
														else
														{
																ToolBase.ReleaseCOM(line);
														}
														break;
												}

										case 0:
										case 180:
										case 360:
												{
														if (line.Length >= pageWidth * borderLineLengthThreshold)
														{
																if (sy < pageHeight / 2.0d)
																{
																		LinesBottom.Add(line);
																}
																else
																{
																		LinesTop.Add(line);
																}
														}
														else
														{
																ToolBase.ReleaseCOM(line);
														}

														break;
												}

										default:
												{

														// Anything else than horizontal / vertical

														ToolBase.ReleaseCOM(line);
														break;
												}
								}
						}

						// After the ascending sort, bottom and left take Last and top and right
						// take First. That picks the line nearest the page centre on each side,
						// i.e. the inner line of a double frame.
						LinesBottom.Sort(CompareHorizontalList);
						LinesTop.Sort(CompareHorizontalList);
						LinesLeft.Sort(CompareVerticalList);
						LinesRight.Sort(CompareVerticalList);

						MyRectangle newrect = new MyRectangle();
						// The centre point seeds the rectangle so that AddLine has a current
						// XMin/YMin to pair with each border coordinate.
						newrect.AddPoint(pageWidth / 2.0d, pageHeight / 2.0d);

						if (LinesBottom.Count > 0)
						{
								newrect.AddLine(LinesBottom.Last(), true);
								foreach (Line2d line in LinesBottom)
								{
										ToolBase.ReleaseCOM(line);
								}
						}

						if (LinesTop.Count > 0)
						{
								newrect.AddLine(LinesTop.First(), true);
								foreach (Line2d line in LinesTop)
								{
										ToolBase.ReleaseCOM(line);
								}
						}

						if (LinesLeft.Count > 0)
						{
								newrect.AddLine(LinesLeft.Last(), false);
								foreach (Line2d line in LinesLeft)
								{
										ToolBase.ReleaseCOM(line);
								}
						}

						if (LinesRight.Count > 0)
						{
								newrect.AddLine(LinesRight.First(), false);
								foreach (Line2d line in LinesRight)
								{
										ToolBase.ReleaseCOM(line);
								}
						}

						// This check is made only after all lists are released, so no kept line is
						// left unreleased when null is returned.
						if (LinesBottom.Count == 0 || LinesTop.Count == 0 || LinesLeft.Count == 0 || LinesRight.Count == 0)
						{
								return null;
						}
						return newrect;
				}

				private static int CompareHorizontalList(Line2d lineA, Line2d lineB)
				{
						double xA = 0;
						double yA = 0;

						lineA.GetStartPoint(ref xA, ref yA);

						double xB = 0;
						double yB = 0;

						lineB.GetStartPoint(ref xB, ref yB);

						// Horizontal lines are ordered by their start Y.
						return yA.CompareTo(yB);
				}

				/// <summary>
				/// Vertical lines are ordered by their start X, matching CompareHorizontalList's
				/// use of start Y.
				/// </summary>
				private static int CompareVerticalList(Line2d lineA, Line2d lineB)
				{
						double xA = 0;
						double yA = 0;

						lineA.GetStartPoint(ref xA, ref yA);

						double xB = 0;
						double yB = 0;

						lineB.GetStartPoint(ref xB, ref yB);

						return xA.CompareTo(xB);
				}
		}
}
