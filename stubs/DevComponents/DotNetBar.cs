// Stand-in for the DevComponents DotNetBar styling types that 002 sets: plain holders of the values.
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public enum eCornerType { Square, Rounded }

    public enum eStyle { Windows7Blue }

    /// <summary>A cell or tree style: its font and text colour are used when a cell is drawn.</summary>
    public class ElementStyle
    {
        public string Class { get; set; }
        public eCornerType CornerType { get; set; }
        public Font Font { get; set; }
        public string Name { get; set; }
        public Color TextColor { get; set; }
    }

    public class ElementStyleCollection : System.Collections.ObjectModel.Collection<ElementStyle> { }

    /// <summary>Application-wide style choice; kept only as set.</summary>
    public class StyleManager : Component
    {
        public StyleManager(IContainer container) { container?.Add(this); }
        public eStyle ManagerStyle { get; set; }
        public Metro.ColorTables.MetroColorGeneratorParameters MetroColorParameters { get; set; }
    }
}

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    public struct MetroColorGeneratorParameters
    {
        public MetroColorGeneratorParameters(Color canvasColor, Color baseColor) { CanvasColor = canvasColor; BaseColor = baseColor; }
        public Color CanvasColor { get; }
        public Color BaseColor { get; }
    }
}

// 002 imports these two namespaces without using a type from them.
namespace DevComponents.DotNetBar.Rendering { internal static class NamespacePlaceholder { } }
namespace DevComponents.Editors { internal static class NamespacePlaceholder { } }
