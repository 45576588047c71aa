namespace Zuby.Properties
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Drawing;
    using System.Globalization;
    using System.Resources;

    [DebuggerNonUserCode, GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    internal class Resources
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        internal Resources()
        {
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("Zuby.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        [EditorBrowsable(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        internal static Bitmap ColumnHeader_Filtered =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_Filtered", resourceCulture);

        internal static Bitmap ColumnHeader_FilteredAndOrderedASC =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_FilteredAndOrderedASC", resourceCulture);

        internal static Bitmap ColumnHeader_FilteredAndOrderedDESC =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_FilteredAndOrderedDESC", resourceCulture);

        internal static Bitmap ColumnHeader_OrderedASC =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_OrderedASC", resourceCulture);

        internal static Bitmap ColumnHeader_OrderedDESC =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_OrderedDESC", resourceCulture);

        internal static Bitmap ColumnHeader_SavedFilters =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_SavedFilters", resourceCulture);

        internal static Bitmap ColumnHeader_UnFiltered =>
            (Bitmap)ResourceManager.GetObject("ColumnHeader_UnFiltered", resourceCulture);

        internal static Bitmap MenuStrip_OrderASCbool =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_OrderASCbool", resourceCulture);

        internal static Bitmap MenuStrip_OrderASCnum =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_OrderASCnum", resourceCulture);

        internal static Bitmap MenuStrip_OrderASCtxt =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_OrderASCtxt", resourceCulture);

        internal static Bitmap MenuStrip_OrderDESCbool =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_OrderDESCbool", resourceCulture);

        internal static Bitmap MenuStrip_OrderDESCnum =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_OrderDESCnum", resourceCulture);

        internal static Bitmap MenuStrip_OrderDESCtxt =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_OrderDESCtxt", resourceCulture);

        internal static Bitmap MenuStrip_ResizeGrip =>
            (Bitmap)ResourceManager.GetObject("MenuStrip_ResizeGrip", resourceCulture);

        internal static Bitmap SearchToolBar_ButtonCaseSensitive =>
            (Bitmap)ResourceManager.GetObject("SearchToolBar_ButtonCaseSensitive", resourceCulture);

        internal static Bitmap SearchToolBar_ButtonClose =>
            (Bitmap)ResourceManager.GetObject("SearchToolBar_ButtonClose", resourceCulture);

        internal static Bitmap SearchToolBar_ButtonFromBegin =>
            (Bitmap)ResourceManager.GetObject("SearchToolBar_ButtonFromBegin", resourceCulture);

        internal static Bitmap SearchToolBar_ButtonSearch =>
            (Bitmap)ResourceManager.GetObject("SearchToolBar_ButtonSearch", resourceCulture);

        internal static Bitmap SearchToolBar_ButtonWholeWord =>
            (Bitmap)ResourceManager.GetObject("SearchToolBar_ButtonWholeWord", resourceCulture);
    }
}
