/*
 * Holds the table's corner choice and the line width it is drawn with.
 */
namespace VALRETIA.SETool.ToleranceTable
{
		public class TolTablePreferences
		{
				public enum TablePosition
				{
						BottomLeft,
						BottomRight,
						TopLeft,
						TopRight
				}

				public double LineWidth { get; set; }
		}
}
