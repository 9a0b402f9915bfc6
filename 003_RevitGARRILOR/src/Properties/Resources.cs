/*
 * Serves the add-in's images and embedded data through static properties that build a new object
 * on every read, with nothing cached. The icon getters return a fresh Bitmap from Blank each time.
 * The two data getters open the named manifest resource through Embedded and read all of it.
 * Callers therefore own each returned Bitmap and may dispose it without affecting later reads.
 * Repeated reads repeat the allocation, and for the data they repeat the full copy as well.
 */
using System.Drawing;
using System.IO;

namespace Ribbon.Properties
{
    /// <summary>
    /// The add-in's resources: the ribbon icons (blank placeholders, 16 or 32 pixels as each name
    /// says), the 2022 updater program and the network ini text, both embedded by the build.
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// new Bitmap(size, size) makes a 32-bit ARGB image whose pixels all start at zero, so
        /// every icon is fully transparent. For example, Blank(32) gives the 32 by 32 image
        /// returned for CSLogo32.
        /// </summary>
        private static Bitmap Blank(int size) { return new Bitmap(size, size); }

        /// <summary>
        /// Looks the name up among this assembly's manifest resources and returns the open stream.
        /// The name has to match exactly the resource name the build gives, and the caller disposes
        /// the stream.
        /// </summary>
        private static Stream Embedded(string name) { return typeof(Resources).Assembly.GetManifestResourceStream(name); }

        /// <summary>The bytes of 2022DaltaZa.exe, the updater that 004 builds.</summary>
        internal static byte[] _2022DaltaZa
        {
            // CopyTo reads the resource from its current position to the end into the
            // MemoryStream. ToArray then returns a copy sized to the data, so each access yields a
            // separate array the caller may change freely. The using blocks dispose both streams
            // even if copying throws.
            get
            {
                using (var stream = Embedded("_2022DaltaZa"))
                using (var bytes = new MemoryStream())
                {
                    stream.CopyTo(bytes);
                    return bytes.ToArray();
                }
            }
        }

        /// <summary>The network ini that CheckRibbonUpdates writes.</summary>
        internal static string BradeRia
        {
            // The StreamReader decodes as UTF-8 unless a byte-order mark says otherwise. Disposing
            // it also disposes the resource stream, so each access returns the whole text as a new
            // string.
            get { using (var reader = new StreamReader(Embedded("BradeRia"))) return reader.ReadToEnd(); }
        }

        internal static Bitmap CSLogo16 { get { return Blank(16); } }
        internal static Bitmap CSLogo32 { get { return Blank(32); } }
        internal static Bitmap CeilingSlice16 { get { return Blank(16); } }
        internal static Bitmap CeilingSlice32 { get { return Blank(32); } }
        internal static Bitmap CktMove16 { get { return Blank(16); } }
        internal static Bitmap CktMove32 { get { return Blank(32); } }
        internal static Bitmap Clash16 { get { return Blank(16); } }
        internal static Bitmap Clash32 { get { return Blank(32); } }
        internal static Bitmap CopyWindows16 { get { return Blank(16); } }
        internal static Bitmap CopyWindows32 { get { return Blank(32); } }
        internal static Bitmap Disconnect16 { get { return Blank(16); } }
        internal static Bitmap Disconnect32 { get { return Blank(32); } }
        internal static Bitmap DraftXL16 { get { return Blank(16); } }
        internal static Bitmap DraftXL32 { get { return Blank(32); } }
        internal static Bitmap ElementTagger16 { get { return Blank(16); } }
        internal static Bitmap ElementTagger32 { get { return Blank(32); } }
        internal static Bitmap FloorPlan3D16 { get { return Blank(16); } }
        internal static Bitmap FloorPlan3D32 { get { return Blank(32); } }
        internal static Bitmap HomeRunCreate16 { get { return Blank(16); } }
        internal static Bitmap HomeRunCreate32 { get { return Blank(32); } }
        internal static Bitmap LevelSlice16 { get { return Blank(16); } }
        internal static Bitmap LevelSlice32 { get { return Blank(32); } }
        internal static Bitmap LinkCAD16 { get { return Blank(16); } }
        internal static Bitmap LinkCAD32 { get { return Blank(32); } }
        internal static Bitmap ParameterScheduler16 { get { return Blank(16); } }
        internal static Bitmap ParameterScheduler32 { get { return Blank(32); } }
        internal static Bitmap ParameterTransformer16 { get { return Blank(16); } }
        internal static Bitmap ParameterTransformer32 { get { return Blank(32); } }
        internal static Bitmap Parameter_Linker16 { get { return Blank(16); } }
        internal static Bitmap Parameter_Linker32 { get { return Blank(32); } }
        internal static Bitmap ProjectSetup16 { get { return Blank(16); } }
        internal static Bitmap ProjectSetup32 { get { return Blank(32); } }
        internal static Bitmap RFAutomator16 { get { return Blank(16); } }
        internal static Bitmap RFAutomator32 { get { return Blank(32); } }
        internal static Bitmap RFLogo16 { get { return Blank(16); } }
        internal static Bitmap RFLogo32 { get { return Blank(32); } }
        internal static Bitmap RF_Download16 { get { return Blank(16); } }
        internal static Bitmap RF_Download32 { get { return Blank(32); } }
        internal static Bitmap RaytraceCreator16 { get { return Blank(16); } }
        internal static Bitmap RaytraceCreator32 { get { return Blank(32); } }
        /// <summary>
        /// The red variants follow the same rule: 16red gives 16 pixels and 32red gives 32.
        /// </summary>
        internal static Bitmap RaytraceMoveDown16red { get { return Blank(16); } }
        internal static Bitmap RaytraceMoveDown32red { get { return Blank(32); } }
        internal static Bitmap RaytraceMoveLeftRight16 { get { return Blank(16); } }
        internal static Bitmap RaytraceMoveLeftRight32 { get { return Blank(32); } }
        internal static Bitmap RaytraceMoveUp16red { get { return Blank(16); } }
        internal static Bitmap RaytraceMoveUp32red { get { return Blank(32); } }
        internal static Bitmap RvtExport16 { get { return Blank(16); } }
        internal static Bitmap RvtExport32 { get { return Blank(32); } }
        internal static Bitmap SectionBox16 { get { return Blank(16); } }
        internal static Bitmap SectionBox32 { get { return Blank(32); } }
        internal static Bitmap Survey16 { get { return Blank(16); } }
        internal static Bitmap Survey32 { get { return Blank(32); } }
        /// <summary>
        /// book32 is the only icon offered in a single size; there is no property for a 16-pixel
        /// book.
        /// </summary>
        internal static Bitmap book32 { get { return Blank(32); } }
        internal static Bitmap folder16 { get { return Blank(16); } }
        internal static Bitmap folder32 { get { return Blank(32); } }
        internal static Bitmap key16 { get { return Blank(16); } }
        internal static Bitmap key32 { get { return Blank(32); } }
        internal static Bitmap magnify16 { get { return Blank(16); } }
        internal static Bitmap magnify32 { get { return Blank(32); } }
        internal static Bitmap move16 { get { return Blank(16); } }
        internal static Bitmap move32 { get { return Blank(32); } }
    }
}
