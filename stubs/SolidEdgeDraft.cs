// A stand-in for the parts of the Solid Edge draft API that the add-ins call; not Solid Edge.
// Sheets, lines, blocks, text boxes and balloons are plain objects in memory that answer from the
// geometry they were given. The examples and tests lay them out as the host would.
using System;
using System.Collections;
using System.Collections.Generic;
using SolidEdgeFramework_VALRETIA;
using SolidEdgeFrameworkSupport_VALRETIA;

namespace SolidEdgeFrameworkSupport_VALRETIA
{
	/// <summary>A host collection: its items are counted from 1.</summary>
	public class ItemCollection<T> : IEnumerable
	{
		protected readonly List<T> items = new List<T>();

		public int Count => items.Count;

		public T Item(int index) => items[index - 1];

		public IEnumerator GetEnumerator() => items.GetEnumerator();
	}

	/// <summary>Empty here: no caller reads the type of a key point.</summary>
	public enum KeyPointType
	{
	}

	public class Lines2d : ItemCollection<Line2d>
	{
		public Line2d AddBy2Points(double x1, double y1, double x2, double y2)
		{
			var line = new Line2d(this, x1, y1, x2, y2);
			items.Add(line);
			return line;
		}

		internal void Remove(Line2d line) => items.Remove(line);
	}

	public class Line2d
	{
		private readonly Lines2d owner;
		private readonly double x1, y1, x2, y2;

		internal Line2d(Lines2d owner, double x1, double y1, double x2, double y2)
		{
			this.owner = owner;
			this.x1 = x1;
			this.y1 = y1;
			this.x2 = x2;
			this.y2 = y2;
		}

		/// <summary>The direction from the start to the end point, in radians.</summary>
		public double Angle => Math.Atan2(y2 - y1, x2 - x1);

		public double Length => Math.Sqrt((x2 - x1) * (x2 - x1) + (y2 - y1) * (y2 - y1));

		public void GetStartPoint(ref double x, ref double y)
		{
			x = x1;
			y = y1;
		}

		public void Range(ref double xMin, ref double yMin, ref double xMax, ref double yMax)
		{
			xMin = Math.Min(x1, x2);
			yMin = Math.Min(y1, y2);
			xMax = Math.Max(x1, x2);
			yMax = Math.Max(y1, y2);
		}

		public void Delete() => owner.Remove(this);
	}

	public class Groups : ItemCollection<Group>
	{
		public Group Add()
		{
			var group = new Group();
			items.Add(group);
			return group;
		}
	}

	public class Group
	{
		public Lines2d Lines2d { get; } = new Lines2d();
	}

	public class TextBoxes : ItemCollection<TextBox>
	{
		public TextBox Add(double x1, double y1, double x2, double y2)
		{
			var textBox = new TextBox(x1, y1, x2, y2);
			items.Add(textBox);
			return textBox;
		}
	}

	public class TextBox
	{
		private readonly double[] xs, ys;

		internal TextBox(double x1, double y1, double x2, double y2)
		{
			// Key points run counter-clockwise from the first corner: corners at the even
			// indices 0 to 6, edge midpoints between them, the centre at 8.
			double cx = (x1 + x2) / 2.0, cy = (y1 + y2) / 2.0;
			xs = new[] { x1, cx, x2, x2, x2, cx, x1, x1, cx };
			ys = new[] { y1, y1, y1, cy, y2, y2, y2, cy, cy };
		}

		public void GetKeyPoint(int index, ref double x, ref double y, ref double z, ref KeyPointType keyPointType, ref int handleType)
		{
			x = xs[index];
			y = ys[index];
			z = 0.0;
		}
	}

	public class Balloons : ItemCollection<Balloon>
	{
		public Balloon Add(double x1, double y1, double x2, double y2, bool leader)
		{
			var balloon = new Balloon(x1, y1, x2, y2) { Leader = leader };
			items.Add(balloon);
			return balloon;
		}
	}

	/// <summary>An object placed on a sheet with a fixed rectangular range.</summary>
	public class RangeItem
	{
		private readonly double x1, y1, x2, y2;

		protected RangeItem(double x1, double y1, double x2, double y2)
		{
			this.x1 = x1;
			this.y1 = y1;
			this.x2 = x2;
			this.y2 = y2;
		}

		public void Range(ref double xMin, ref double yMin, ref double xMax, ref double yMax)
		{
			xMin = x1;
			yMin = y1;
			xMax = x2;
			yMax = y2;
		}
	}

	public class Balloon : RangeItem
	{
		internal Balloon(double x1, double y1, double x2, double y2)
			: base(x1, y1, x2, y2)
		{
		}

		public int Callout { get; set; } = 1;
		public bool Leader { get; set; }
	}
}

namespace SolidEdgeDraft_VALRETIA
{
	public class DraftDocument : SolidEdgeDocument
	{
		/// <summary>Host's side: a draft with one sheet of the given size and a visible background sheet.</summary>
		public DraftDocument(double sheetWidth, double sheetHeight, Application application = null, string fullName = "Draft1.dft")
			: base(application, fullName, DocumentTypeConstants.igDraftDocument)
		{
			ActiveSheet = new Sheet(this, sheetWidth, sheetHeight, new Sheet(this, sheetWidth, sheetHeight, null));
		}

		public Sheet ActiveSheet { get; }
	}

	public class Sheet
	{
		internal Sheet(DraftDocument document, double width, double height, Sheet background)
		{
			Document = document;
			SheetSetup = new SheetSetup { SheetWidth = width, SheetHeight = height };
			Background = background;
			BackgroundVisible = background != null;
		}

		public object Document { get; }
		public Sheet Background { get; }
		public bool BackgroundVisible { get; set; }
		public SheetSetup SheetSetup { get; }
		public Lines2d Lines2d { get; } = new Lines2d();
		public object Groups { get; } = new Groups();
		public BlockOccurrences BlockOccurrences { get; } = new BlockOccurrences();
		public object TextBoxes { get; } = new TextBoxes();
		public object Balloons { get; } = new Balloons();
	}

	public class SheetSetup
	{
		public double SheetWidth { get; set; }
		public double SheetHeight { get; set; }
	}

	public class BlockOccurrences : ItemCollection<BlockOccurrence>
	{
		public BlockOccurrence Add(double x1, double y1, double x2, double y2)
		{
			var occurrence = new BlockOccurrence(x1, y1, x2, y2);
			items.Add(occurrence);
			return occurrence;
		}
	}

	public class BlockOccurrence : RangeItem
	{
		internal BlockOccurrence(double x1, double y1, double x2, double y2)
			: base(x1, y1, x2, y2)
		{
		}

		public BlockView BlockView { get; } = new BlockView();
	}

	public class BlockView
	{
		public Lines2d Lines2d { get; } = new Lines2d();
	}
}
