// Stand-in for Solid Edge (the host is not rebuilt): what a dimension has as an element of its
// document - its object type code, its place on a layer and whether it is exposed as a variable.
namespace SolidEdgeFrameworkSupport_VALRETIA
{
    public partial class Dimension
    {
        /// <summary>The object type code that tells a dimension from a variable.</summary>
        private const int DimensionObjectType = 488188096;

        public int Type => DimensionObjectType;
        /// <summary>The name of the layer the dimension lies on.</summary>
        public string Layer { get; set; }
        public bool Expose { get; set; } = true;
    }
}
