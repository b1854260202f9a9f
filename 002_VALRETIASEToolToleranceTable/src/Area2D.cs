using System;

namespace VALRETIA.Framework.Geometry
{
		/// <summary>
		/// An axis-aligned 2D extent. It starts empty and grows with each point or area added. An
		/// empty area has no size and lies outside every area.
		/// </summary>
		public class Area2D
		{
				private bool isEmpty = true;

				public double XMin { get; private set; }
				public double YMin { get; private set; }
				public double XMax { get; private set; }
				public double YMax { get; private set; }

				public double Width => XMax - XMin;
				public double Height => YMax - YMin;

				public void AddPoint(double x, double y)
				{
						if (isEmpty)
						{
								XMin = XMax = x;
								YMin = YMax = y;
								isEmpty = false;
						}
						else
						{
								XMin = Math.Min(XMin, x);
								YMin = Math.Min(YMin, y);
								XMax = Math.Max(XMax, x);
								YMax = Math.Max(YMax, y);
						}
				}

				public void AddArea(Area2D a)
				{
						if (!a.isEmpty)
						{
								AddPoint(a.XMin, a.YMin);
								AddPoint(a.XMax, a.YMax);
						}
				}

				public void Move(double dx, double dy)
				{
						XMin += dx;
						XMax += dx;
						YMin += dy;
						YMax += dy;
				}

				/// <summary>
				/// True when a lies within this area, edges included.
				/// </summary>
				public bool IsAreaInside(Area2D a)
				{
						return !isEmpty && !a.isEmpty && a.XMin >= XMin && a.XMax <= XMax && a.YMin >= YMin && a.YMax <= YMax;
				}

				/// <summary>
				/// True when the two areas share an inner part; touching edges don't count.
				/// </summary>
				public bool AreaIntersects(Area2D a)
				{
						return !isEmpty && !a.isEmpty && a.XMin < XMax && a.XMax > XMin && a.YMin < YMax && a.YMax > YMin;
				}

				public bool IsAreaOutside(Area2D a)
				{
						return !AreaIntersects(a);
				}
		}
}
