// Stand-in for DevExpress.XtraGrid (DevExpress, not served): GridControl is a WinForms DataGridView
// bound to DataSource; its GridView builds the grid's columns from the GridColumns, reads and
// deletes rows of the data source, and each GridColumn gives the sum of its field as SummaryText.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.Data
{
    public enum SummaryItemType { None, Sum }
}

namespace DevExpress.XtraGrid
{
    public class GridControl : DataGridView
    {
        /// <summary>The row handle when no row is focused.</summary>
        public const int InvalidRowHandle = int.MinValue;

        private GridView mainView;

        public GridControl()
        {
            AutoGenerateColumns = false;
            AllowUserToAddRows = false;
            AllowUserToDeleteRows = false;
            ReadOnly = true;
            RowHeadersVisible = false;
            BackgroundColor = System.Drawing.SystemColors.Window;
            MultiSelect = false;
            SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            base.DataSource = Binding;
            CellContentClick += OnCellContentClick;
        }

        /// <summary>The rows as the grid shows them; Position is the focused row.</summary>
        internal BindingSource Binding { get; } = new BindingSource();

        public GridView MainView
        {
            get { return mainView; }
            set
            {
                mainView = value;
                value.GridControl = this;
            }
        }

        public new object DataSource
        {
            get { return Binding.DataSource; }
            set
            {
                bool changed = !ReferenceEquals(Binding.DataSource, value);
                Binding.DataSource = value;
                // Mono's DataGridView loses the ties of its columns to the rows' properties when the list changes: bind anew
                if (changed)
                {
                    base.DataSource = null;
                    base.DataSource = Binding;
                }
                RefreshDataSource();
            }
        }

        /// <summary>Reads the data source again, after rows were added, changed or removed.</summary>
        public void RefreshDataSource()
        {
            Binding.ResetBindings(false);
        }

        private void OnCellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.RowIndex < 0 || !(Columns[e.ColumnIndex].Tag is Tuple<RepositoryItemButtonEdit, EditorButton> pressed))
                return;
            Binding.Position = e.RowIndex;
            pressed.Item1.PerformClick(this, pressed.Item2);
        }
    }
}

namespace DevExpress.XtraGrid.Columns
{
    public class GridColumnSummaryItem
    {
        public SummaryItemType SummaryType { get; set; }

        /// <summary>The format of the summary text; {0} is the value.</summary>
        public string DisplayFormat { get; set; } = "{0}";
    }

    public class GridColumn : Component
    {
        private string caption = "";
        private string fieldName = "";
        private int visibleIndex = -1;
        private int width = 75;
        private RepositoryItem columnEdit;

        internal ColumnView View { get; set; }

        public string Caption { get { return caption; } set { caption = value; Changed(); } }

        /// <summary>The property of the data source's rows that the column shows.</summary>
        public string FieldName { get { return fieldName; } set { fieldName = value; Changed(); } }

        /// <summary>A column is shown while its VisibleIndex is 0 or more; showing one puts it last.</summary>
        public bool Visible
        {
            get { return visibleIndex >= 0; }
            set { if (value != Visible) VisibleIndex = value ? (View?.Columns.Count(c => c.Visible) ?? 0) : -1; }
        }

        public int VisibleIndex { get { return visibleIndex; } set { visibleIndex = value; Changed(); } }

        public int Width { get { return width; } set { width = value; Changed(); } }

        /// <summary>The cell editor: buttons for a RepositoryItemButtonEdit, wrapped text for a memo.</summary>
        public RepositoryItem ColumnEdit { get { return columnEdit; } set { columnEdit = value; Changed(); } }

        public GridColumnSummaryItem SummaryItem { get; } = new GridColumnSummaryItem();

        /// <summary>The sum of the field over all rows, formatted by SummaryItem.DisplayFormat;
        /// empty where the column has no sum.</summary>
        public string SummaryText
        {
            get
            {
                if (SummaryItem.SummaryType != SummaryItemType.Sum || View == null)
                    return "";
                decimal sum = 0;
                for (int row = 0; row < View.RowCount; row++)
                {
                    object value = View.GetRowCellValue(row, FieldName);
                    if (value != null && value != DBNull.Value)
                        sum += Convert.ToDecimal(value);
                }
                return string.Format(SummaryItem.DisplayFormat, sum);
            }
        }

        private void Changed()
        {
            View?.BuildColumns();
        }
    }

    public class GridColumnCollection : Collection<GridColumn>
    {
        private readonly ColumnView view;

        internal GridColumnCollection(ColumnView view)
        {
            this.view = view;
        }

        public void AddRange(GridColumn[] columns)
        {
            foreach (GridColumn column in columns)
                Add(column);
        }

        protected override void InsertItem(int index, GridColumn item)
        {
            base.InsertItem(index, item);
            item.View = view;
            view.BuildColumns();
        }
    }
}

namespace DevExpress.XtraGrid.Views.Base
{
    /// <summary>The rows of a GridControl, read from its data source.</summary>
    public class ColumnView : Component, ISupportInitialize
    {
        private GridControl grid;

        public ColumnView()
        {
            Columns = new GridColumnCollection(this);
        }

        public GridColumnCollection Columns { get; }

        public GridControl GridControl
        {
            get { return grid; }
            set
            {
                grid = value;
                BuildColumns();
            }
        }

        public int RowCount => grid == null ? 0 : grid.Binding.Count;

        public int DataRowCount => RowCount;

        public int FocusedRowHandle
        {
            get { return RowCount == 0 ? GridControl.InvalidRowHandle : grid.Binding.Position; }
            set
            {
                if (value >= 0 && value < RowCount)
                    grid.Binding.Position = value;
            }
        }

        /// <summary>The first row on screen.</summary>
        public int TopRowIndex
        {
            get { return grid == null ? 0 : Math.Max(grid.FirstDisplayedScrollingRowIndex, 0); }
            set
            {
                if (grid != null && value >= 0 && value < grid.Rows.Count)
                    grid.FirstDisplayedScrollingRowIndex = value;
            }
        }

        public object GetRowCellValue(int rowHandle, string fieldName)
        {
            if (rowHandle < 0 || rowHandle >= RowCount)
                return null;
            object row = grid.Binding[rowHandle];
            return TypeDescriptor.GetProperties(row).Find(fieldName, false)?.GetValue(row);
        }

        public string GetFocusedRowCellDisplayText(GridColumn column)
        {
            return Convert.ToString(GetRowCellValue(FocusedRowHandle, column.FieldName));
        }

        /// <summary>One row is selected at a time: the focused one.</summary>
        public int[] GetSelectedRows()
        {
            return RowCount == 0 ? new int[0] : new[] { FocusedRowHandle };
        }

        /// <summary>Removes the focused row from the data source.</summary>
        public void DeleteSelectedRows()
        {
            if (RowCount > 0)
                grid.Binding.RemoveAt(grid.Binding.Position);
        }

        public void RefreshData()
        {
            grid?.RefreshDataSource();
        }

        public void BeginInit() { }

        public void EndInit() { }

        /// <summary>Lays out the grid's columns from the visible GridColumns, in VisibleIndex order:
        /// a button column for each button of a RepositoryItemButtonEdit, else a text column.</summary>
        internal void BuildColumns()
        {
            if (grid == null)
                return;
            grid.Columns.Clear();
            foreach (GridColumn column in Columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex))
            {
                if (column.ColumnEdit is RepositoryItemButtonEdit edit)
                {
                    foreach (EditorButton button in edit.Buttons)
                        grid.Columns.Add(new DataGridViewButtonColumn
                        {
                            HeaderText = column.Caption, Text = button.Caption, Tag = Tuple.Create(edit, button),
                            UseColumnTextForButtonValue = true, FillWeight = column.Width
                        });
                    continue;
                }
                var text = new DataGridViewTextBoxColumn
                {
                    HeaderText = column.Caption, DataPropertyName = column.FieldName, FillWeight = column.Width
                };
                if (column.ColumnEdit is RepositoryItemMemoEdit)
                    text.DefaultCellStyle.WrapMode = DataGridViewTriState.True;
                grid.Columns.Add(text);
            }
        }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public class GridView : ColumnView { }
}

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    // The plug-in imports this namespace and uses none of it.
    internal static class NamespaceMarker { }
}
