// Stand-in for Infragistics UltraWinGrid (not served): an UltraGrid with only the members 001
// calls, built on a DataGridView that shows its DataSource's rows. Column widths and hiding, cell
// Text/Value and a cell's back colour act on the grid; the other appearance settings the designer
// sets are kept as plain values. InitializeLayout is raised when data is bound.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Infragistics.Win
{
	public enum UIElementBorderStyle { Default, None, Solid, Dotted }
	public enum DefaultableBoolean { Default, True, False }
	public enum GradientStyle { Default, None, Vertical, Horizontal }
	public enum GradientAlignment { Default, Element }
	public enum TextTrimming { Default, None, EllipsisCharacter }
	public enum HeaderStyle { Default, Standard }
	public enum HAlign { Default, Left, Center, Right }

	public class FontData
	{
		public float SizeInPoints { get; set; }
		public string Name { get; set; }
	}

	public class Appearance
	{
		public Color BackColor { get; set; }
		public Color BackColor2 { get; set; }
		public Color BorderColor { get; set; }
		public Color ForeColor { get; set; }
		public GradientStyle BackGradientStyle { get; set; }
		public GradientAlignment BackGradientAlignment { get; set; }
		public TextTrimming TextTrimming { get; set; }
		public HAlign TextHAlign { get; set; }
		public string TextHAlignAsString { get; set; }
		public FontData FontData { get; } = new FontData();
	}
}

namespace Infragistics.Win.UltraWinGrid
{
	using Infragistics.Win;

	public enum CellClickAction { Default, EditAndSelectText }
	public enum RowSelectorHeaderStyle { Default, SeparateElement }
	public enum SelectType { Default, None }
	public enum ScrollBounds { Default, ScrollToFill }
	public enum ScrollStyle { Default, Immediate }
	public enum ViewStyleBand { Default, OutlookGroupBy }
	public enum SortIndicator { Default, None, Ascending, Descending }
	public enum HeaderClickAction { Default, Select }
	public enum Activation { AllowEdit, Disabled }

	public class InitializeLayoutEventArgs : EventArgs
	{
		public InitializeLayoutEventArgs(UltraGridLayout layout) { Layout = layout; }
		public UltraGridLayout Layout { get; }
	}

	public class UltraGrid : DataGridView
	{
		public event EventHandler<InitializeLayoutEventArgs> InitializeLayout;

		public UltraGrid()
		{
			DisplayLayout = new UltraGridLayout(this);
			AllowUserToAddRows = false;
			RowHeadersVisible = false;
			ReadOnly = true;
		}

		public UltraGridLayout DisplayLayout { get; }

		public new object DataSource
		{
			get { return base.DataSource; }
			set
			{
				base.DataSource = value;
				InitializeLayout?.Invoke(this, new InitializeLayoutEventArgs(DisplayLayout));
			}
		}

		public new RowsCollection Rows => new RowsCollection(this);
	}

	public class RowsCollection
	{
		readonly DataGridView grid;
		internal RowsCollection(DataGridView grid) { this.grid = grid; }
		public int Count => grid.Rows.Count;
		public UltraGridRow this[int index] => new UltraGridRow(grid.Rows[index]);
	}

	public class UltraGridRow
	{
		readonly DataGridViewRow row;
		internal UltraGridRow(DataGridViewRow row) { this.row = row; }
		public int Height { get { return row.Height; } set { row.Height = value; } }
		public CellsCollection Cells => new CellsCollection(row);
	}

	public class CellsCollection
	{
		readonly DataGridViewRow row;
		internal CellsCollection(DataGridViewRow row) { this.row = row; }
		public UltraGridCell this[int index] => new UltraGridCell(row.Cells[index]);
	}

	public class UltraGridCell
	{
		readonly DataGridViewCell cell;
		internal UltraGridCell(DataGridViewCell cell) { this.cell = cell; }

		public object Value { get { return cell.Value; } set { cell.Value = value; } }
		public string Text => Convert.ToString(cell.Value);
		public CellAppearance Appearance => new CellAppearance(cell);
	}

	// A cell's appearance: its back colour is the cell's own, repainted when it is set.
	public class CellAppearance
	{
		readonly DataGridViewCell cell;
		internal CellAppearance(DataGridViewCell cell) { this.cell = cell; }
		public Color BackColor { get { return cell.Style.BackColor; } set { cell.Style.BackColor = value; cell.DataGridView?.InvalidateCell(cell); } }
	}

	public class UltraGridLayout
	{
		readonly UltraGrid grid;
		internal UltraGridLayout(UltraGrid grid) { this.grid = grid; }

		public Appearance Appearance { get; set; } = new Appearance();
		public UIElementBorderStyle BorderStyle { get; set; }
		public DefaultableBoolean CaptionVisible { get; set; }
		public GroupByBox GroupByBox { get; } = new GroupByBox();
		public int MaxColScrollRegions { get; set; }
		public int MaxRowScrollRegions { get; set; }
		public UltraGridOverride Override { get; } = new UltraGridOverride();
		public ScrollBounds ScrollBounds { get; set; }
		public ScrollStyle ScrollStyle { get; set; }
		public ViewStyleBand ViewStyleBand { get; set; }
		public RowsCollection Rows => grid.Rows;
		public BandsCollection Bands => new BandsCollection(grid);
	}

	public class GroupByBox
	{
		public Appearance Appearance { get; set; }
		public Appearance BandLabelAppearance { get; set; }
		public Appearance PromptAppearance { get; set; }
		public UIElementBorderStyle BorderStyle { get; set; }
		public bool Hidden { get; set; }
	}

	public class UltraGridOverride
	{
		public Appearance ActiveRowAppearance { get; set; }
		public Appearance CardAreaAppearance { get; set; }
		public Appearance CellAppearance { get; set; }
		public Appearance GroupByRowAppearance { get; set; }
		public Appearance HeaderAppearance { get; set; } = new Appearance();
		public Appearance RowAppearance { get; set; }
		public Appearance RowSelectorAppearance { get; set; }
		public Appearance TemplateAddRowAppearance { get; set; }
		public DefaultableBoolean AllowRowFiltering { get; set; }
		public DefaultableBoolean RowSelectors { get; set; }
		public UIElementBorderStyle BorderStyleCell { get; set; }
		public UIElementBorderStyle BorderStyleRow { get; set; }
		public CellClickAction CellClickAction { get; set; }
		public int CellPadding { get; set; }
		public HeaderStyle HeaderStyle { get; set; }
		public HeaderClickAction HeaderClickAction { get; set; }
		public RowSelectorHeaderStyle RowSelectorHeaderStyle { get; set; }
		public SelectType SelectTypeCell { get; set; }
		public SelectType SelectTypeCol { get; set; }
		public SelectType SelectTypeRow { get; set; }
	}

	public class BandsCollection
	{
		readonly DataGridView grid;
		internal BandsCollection(DataGridView grid) { this.grid = grid; }
		/// <summary>
		/// The index is ignored, so every index gives a band over the whole grid, whereas in
		/// UltraGrid each index names its own band of the hierarchy.
		/// </summary>
		public UltraGridBand this[int index] => new UltraGridBand(grid);
	}

	public class UltraGridBand
	{
		readonly DataGridView grid;
		internal UltraGridBand(DataGridView grid) { this.grid = grid; }
		public ColumnsCollection Columns => new ColumnsCollection(grid);
		public ColumnFilters ColumnFilters { get; } = new ColumnFilters();
	}

	public class ColumnFilters
	{
		/// <summary>
		/// Does nothing here, whereas UltraGrid removes the band's filter conditions.
		/// </summary>
		public void ClearAllFilters() { }
	}

	public class ColumnsCollection
	{
		readonly DataGridView grid;
		internal ColumnsCollection(DataGridView grid) { this.grid = grid; }
		public UltraGridColumn this[int index] => new UltraGridColumn(grid.Columns[index]);
	}

	public class UltraGridColumn
	{
		readonly DataGridViewColumn column;
		internal UltraGridColumn(DataGridViewColumn column) { this.column = column; }

		public int Width { get { return column.Width; } set { column.Width = value; } }
		public bool Hidden { get { return !column.Visible; } set { column.Visible = !value; } }
		public Activation CellActivation
		{
			get { return column.ReadOnly ? Activation.Disabled : Activation.AllowEdit; }
			// Disabled only makes the column read-only here, whereas in UltraGrid a disabled cell
			// cannot even be activated.
			set { column.ReadOnly = value == Activation.Disabled; }
		}
		/// <summary>
		/// Only stored here; in UltraGrid setting Ascending or Descending also sorts the rows by
		/// the column.
		/// </summary>
		public SortIndicator SortIndicator { get; set; }
		/// <summary>
		/// Each Columns[i] access builds a new UltraGridColumn with a fresh Appearance, so a value
		/// set here neither reaches the grid nor is seen by a later Columns[i], whereas an
		/// UltraGrid column keeps its CellAppearance.
		/// </summary>
		public Appearance CellAppearance { get; } = new Appearance();
	}
}
