// Stand-in for the GlacialList control (GlacialComponents.Controls), which is not served:
// a grid list with columns and sub-items, drawn by a WinForms ListView in Details view.
// It holds the members the restore control (016) and its hosts use, and no more.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace GlacialComponents.Controls
{
    public enum GLControlStyles { Normal, SuperFlat, XP }
    public enum GLGridLines { gridNone, gridHorizontal, gridVertical, gridBoth }
    public enum GLGridLineStyles { gridNone, gridSolid, gridDashed }
    public enum GLGridTypes { gridOnExists, gridNormal }
    public enum SortTypes { None, InsertionSort, MergeSort, QuickSort }

    public class GlacialList : Control
    {
        private readonly ListView view = new ListView();
        private readonly GLColumnCollection columns;
        private readonly GLItemCollection items;
        private GLGridLines gridLines = GLGridLines.gridBoth;
        private bool headerVisible = true;

        public GlacialList()
        {
            view.View = View.Details;
            view.Dock = DockStyle.Fill;
            view.HideSelection = false;
            view.GridLines = true;
            view.FullRowSelect = true;
            view.Click += (s, e) => OnClick(e);
            Controls.Add(view);
            columns = new GLColumnCollection(view);
            items = new GLItemCollection(view);
        }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public GLColumnCollection Columns { get { return columns; } }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public GLItemCollection Items { get { return items; } }

        public bool AllowColumnResize { get; set; }
        public bool AllowMultiselect { get { return view.MultiSelect; } set { view.MultiSelect = value; } }
        public Color AlternateBackground { get; set; }
        public bool AlternatingColors { get; set; }
        public bool AutoHeight { get; set; }
        public bool BackgroundStretchToFit { get; set; }
        public GLControlStyles ControlStyle { get; set; }
        public bool FullRowSelect { get { return view.FullRowSelect; } set { view.FullRowSelect = value; } }
        public Color GridColor { get; set; }
        public GLGridLines GridLines
        {
            get { return gridLines; }
            set { gridLines = value; view.GridLines = value != GLGridLines.gridNone; }
        }
        public GLGridLineStyles GridLineStyle { get; set; }
        public GLGridTypes GridTypes { get; set; }
        public int HeaderHeight { get; set; }
        public bool HeaderVisible
        {
            get { return headerVisible; }
            set { headerVisible = value; view.HeaderStyle = value ? ColumnHeaderStyle.Nonclickable : ColumnHeaderStyle.None; }
        }
        public bool HeaderWordWrap { get; set; }
        public bool HotColumnTracking { get; set; }
        public bool HotItemTracking { get { return view.HotTracking; } set { view.HotTracking = value; } }
        public Color HotTrackingColor { get; set; }
        public bool HoverEvents { get; set; }
        public int HoverTime { get; set; }
        public ImageList ImageList { get { return view.SmallImageList; } set { view.SmallImageList = value; } }
        public int ItemHeight { get; set; }
        public bool ItemWordWrap { get; set; }
        public bool Selectable { get; set; }
        public Color SelectedTextColor { get; set; }
        public Color SelectionColor { get; set; }
        public bool ShowBorder
        {
            get { return view.BorderStyle != BorderStyle.None; }
            set { view.BorderStyle = value ? BorderStyle.FixedSingle : BorderStyle.None; }
        }
        public bool ShowFocusRect { get; set; }
        public SortTypes SortType { get; set; }
        public Color SuperFlatHeaderColor { get; set; }

        public override Color BackColor
        {
            get { return base.BackColor; }
            set { base.BackColor = value; view.BackColor = value; }
        }
    }

    public class GLColumn
    {
        internal readonly ColumnHeader Header;
        internal GLColumn(ColumnHeader header) { Header = header; }
        public string Text { get { return Header.Text; } set { Header.Text = value; } }
        public int Width { get { return Header.Width; } set { Header.Width = value; } }
    }

    public class GLColumnCollection : IEnumerable
    {
        private readonly ListView view;
        private readonly ArrayList list = new ArrayList();
        internal GLColumnCollection(ListView view) { this.view = view; }

        public int Count { get { return list.Count; } }
        public GLColumn this[int index] { get { return (GLColumn)list[index]; } }

        public GLColumn Add(string text, int width)
        {
            GLColumn col = new GLColumn(view.Columns.Add(text, width));
            list.Add(col);
            return col;
        }

        public void Clear() { view.Columns.Clear(); list.Clear(); }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    public class GLSubItem
    {
        private readonly ListViewItem.ListViewSubItem sub;
        internal GLSubItem(ListViewItem.ListViewSubItem sub) { this.sub = sub; }
        public string Text { get { return sub.Text; } set { sub.Text = value; } }
    }

    /// <summary>The cells of a row; a cell past the last one is made when it is first asked for.</summary>
    public class GLSubItemCollection
    {
        private readonly ListViewItem row;
        internal GLSubItemCollection(ListViewItem row) { this.row = row; }

        public int Count { get { return row.SubItems.Count; } }

        public GLSubItem this[int index]
        {
            get
            {
                while (row.SubItems.Count <= index)
                    row.SubItems.Add("");
                return new GLSubItem(row.SubItems[index]);
            }
        }
    }

    public class GLItem
    {
        internal readonly ListViewItem Row;
        private readonly GLSubItemCollection subItems;

        public GLItem() : this(new ListViewItem()) { }
        internal GLItem(ListViewItem row)
        {
            Row = row;
            Row.Tag = this;
            subItems = new GLSubItemCollection(row);
        }

        public string Text { get { return Row.Text; } set { Row.Text = value; } }
        public object Tag { get; set; }
        public GLSubItemCollection SubItems { get { return subItems; } }
        public bool Selected { get { return Row.Selected; } set { Row.Selected = value; } }
    }

    public class GLItemCollection : IEnumerable
    {
        private readonly ListView view;
        private readonly ArrayList list = new ArrayList();
        internal GLItemCollection(ListView view) { this.view = view; }

        public int Count { get { return list.Count; } }
        public GLItem this[int index] { get { return (GLItem)list[index]; } }

        public GLItem Add(string text)
        {
            GLItem item = new GLItem(new ListViewItem(text));
            return Add(item);
        }

        public GLItem Add(GLItem item)
        {
            view.Items.Add(item.Row);
            list.Add(item);
            return item;
        }

        public void Remove(GLItem item)
        {
            if (list.Contains(item))
            {
                view.Items.Remove(item.Row);
                list.Remove(item);
            }
        }

        public void RemoveAt(int index) { Remove(this[index]); }

        public int FindItemIndex(GLItem item) { return list.IndexOf(item); }

        public void Clear() { view.Items.Clear(); list.Clear(); }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }
}
