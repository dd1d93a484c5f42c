// Stand-in for the Windows Forms chart control (System.Windows.Forms.DataVisualization), whose
// Mono build throws NotImplementedException from BeginInit on: only the members the panel's
// "Painel Analítico" uses. It keeps the series and points it is given and draws each point as a
// bar with its label; no axes, 3D or legends are rendered.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;

namespace System.Windows.Forms.DataVisualization.Charting
{
    public enum BorderSkinStyle { None, Emboss }
    public enum Docking { Top, Right, Bottom, Left }
    public enum SeriesChartType { Column, Area, Doughnut, Pie, Spline }

    public class NamedCollection<T> : Collection<T> where T : class
    {
        public T this[string name] => this.FirstOrDefault(i => (string)i.GetType().GetProperty("Name")?.GetValue(i) == name);
    }

    public class BorderSkin
    {
        public Color BackColor { get; set; }
        public BorderSkinStyle SkinStyle { get; set; }
    }

    public class ChartArea3DStyle { public bool Enable3D { get; set; } }
    public class Axis { public Font TitleFont { get; set; } }

    public class ChartArea
    {
        public string Name { get; set; }
        public ChartArea3DStyle Area3DStyle { get; } = new ChartArea3DStyle();
        public Axis AxisX { get; } = new Axis();
        public Axis AxisX2 { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
        public Axis AxisY2 { get; } = new Axis();
    }

    public class LegendItem
    {
        public Color Color { get; set; }
        public string Name { get; set; }
    }

    public class LegendItemsCollection : Collection<LegendItem>
    {
        public int Add(Color color, string text)
        {
            Add(new LegendItem { Color = color, Name = text });
            return Count - 1;
        }
    }

    public class Legend
    {
        public string Name { get; set; }
        public Color BackColor { get; set; }
        public Color BackImageTransparentColor { get; set; }
        public Font Font { get; set; }
        public bool IsTextAutoFit { get; set; }
        public Color TitleBackColor { get; set; }
        public Font TitleFont { get; set; }
        public Docking Docking { get; set; }
        public LegendItemsCollection CustomItems { get; } = new LegendItemsCollection();
    }

    public class Title
    {
        public string Name { get; set; }
        public string Text { get; set; }
        public Font Font { get; set; }
    }

    public class DataPoint
    {
        public double[] YValues { get; set; } = new double[1];
        public string AxisLabel { get; set; }
        public string LegendText { get; set; }
        public string ToolTip { get; set; }
        public bool IsValueShownAsLabel { get; set; }
        public bool IsVisibleInLegend { get; set; } = true;
        public Color Color { get; set; }
    }

    public class Series
    {
        public string Name { get; set; }
        public string ChartArea { get; set; }
        public string Legend { get; set; }
        public string LegendText { get; set; }
        public SeriesChartType ChartType { get; set; }
        public Color Color { get; set; }
        public Color BackSecondaryColor { get; set; }
        public Color BorderColor { get; set; }
        public Color LabelBackColor { get; set; }
        public Font Font { get; set; }
        public bool IsValueShownAsLabel { get; set; }
        public bool IsVisibleInLegend { get; set; }
        public string XValueMember { get; set; }
        public string YValueMembers { get; set; }
        public int YValuesPerPoint { get; set; }
        public Collection<DataPoint> Points { get; } = new Collection<DataPoint>();
    }

    public class Chart : Control, ISupportInitialize
    {
        public NamedCollection<ChartArea> ChartAreas { get; } = new NamedCollection<ChartArea>();
        public NamedCollection<Legend> Legends { get; } = new NamedCollection<Legend>();
        public NamedCollection<Series> Series { get; } = new NamedCollection<Series>();
        public NamedCollection<Title> Titles { get; } = new NamedCollection<Title>();
        public BorderSkin BorderSkin { get; } = new BorderSkin();
        public Color BorderlineColor { get; set; }
        public int BorderlineWidth { get; set; }

        public void BeginInit() { }
        public void EndInit() { }
        public void DataBind() { Invalidate(); }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var pontos = Series.SelectMany(s => s.Points).ToList();
            float y = 4;
            foreach (Title t in Titles)
            {
                e.Graphics.DrawString(t.Text, t.Font ?? Font, Brushes.Black, 4, y);
                y += (t.Font ?? Font).GetHeight() + 2;
            }
            double maximo = pontos.Count == 0 ? 0 : pontos.Max(p => p.YValues.Length > 0 ? p.YValues[0] : 0);
            float linha = Font.GetHeight() + 4;
            foreach (DataPoint p in pontos)
            {
                if (y + linha > Height) break;
                double valor = p.YValues.Length > 0 ? p.YValues[0] : 0;
                float largura = maximo > 0 ? (float)(valor / maximo * (Width / 2)) : 0;
                using (var pincel = new SolidBrush(p.Color.IsEmpty ? Color.SteelBlue : p.Color))
                    e.Graphics.FillRectangle(pincel, 4, y, largura, linha - 4);
                e.Graphics.DrawString((p.AxisLabel ?? p.LegendText ?? "") + " " + valor, Font, Brushes.Black, Width / 2 + 8, y);
                y += linha;
            }
        }
    }
}
