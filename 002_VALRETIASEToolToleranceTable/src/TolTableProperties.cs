namespace VALRETIA.SETool.ToleranceTable
{
		/// <summary>
		/// The settings of a tolerance table. The offsets of the chosen corner are stored here:
		/// left and bottom from the sheet's origin, right and top from the sheet's far edges.
		/// </summary>
		public class TolTableProperties
		{
				public TolTablePreferences.TablePosition SelectPosWPF { get; set; }
				public TolTablePreferences TablePreferences { get; set; } = new TolTablePreferences();

				public double LeftBWPF { get; set; }
				public double BottomLWPF { get; set; }
				public double RightBWPF { get; set; }
				public double BottomRWPF { get; set; }
				public double LeftTWPF { get; set; }
				public double TopLWPF { get; set; }
				public double RightTWPF { get; set; }
				public double TopRWPF { get; set; }
		}
}
