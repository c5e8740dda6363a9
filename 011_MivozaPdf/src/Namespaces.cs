// Namespaces that files of this part name in a using directive while the part declares nothing in
// them (or while the files that do are not yet built).
namespace Mivoza.Pdf.Primitives { }
namespace Mivoza.Pdf.DigitalSignatures { }
namespace Mivoza.Pdf.GL { }
namespace Mivoza.Pdf.IO.IL { }
namespace Mivoza.Pdf.IO.Windows.Text { }
namespace Mivoza.Pdf.Core.IO { }
namespace Mivoza.Pdf.Core.Fonts { }
namespace Mivoza.Pdf.Logical { }
namespace Mivoza.Pdf.Graphics.Svg { }
namespace Mivoza.Pdf.CosMap { }
namespace Mivoza.Pdf.Imaging { }
namespace Mivoza.Pdf.Rendering { }
namespace Mivoza.Pdf.Imaging.Png { }
namespace Mivoza.Pdf.Core.Primitives { }
namespace Mivoza.Pdf.Transforms { }
