using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Drawing;
using System.Globalization;
using System.Resources;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Updater.My.Resources
{
    [StandardModule]
    [GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "11.0.0.0")]
    [DebuggerNonUserCode]
    [CompilerGenerated]
    [HideModuleName]
    [DesignerGenerated]
    internal static class Resources
    {
        private static ResourceManager resourceMan;

        private static CultureInfo resourceCulture;

        internal static ResourceManager ResourceManager
        {
            [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    ResourceManager resourceManager = new ResourceManager("Updater.Resources", typeof(Resources).Assembly);
                    resourceMan = resourceManager;
                }
                return resourceMan;
            }
        }

        internal static CultureInfo Culture
        {
            [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
            get
            {
                return resourceCulture;
            }
            [MethodImpl(MethodImplOptions.NoInlining | MethodImplOptions.NoOptimization)]
            set
            {
                resourceCulture = value;
            }
        }

        internal static Icon Ico_Repair_Fixer_Help
        {
            get
            {
                object @object = RuntimeHelpers.GetObjectValue(ResourceManager.GetObject("Ico_Repair_Fixer_Help", resourceCulture));
                return (Icon)RuntimeHelpers.GetObjectValue(@object);
            }
        }

        internal static Bitmap Pic_Addressbook
        {
            get
            {
                object @object = RuntimeHelpers.GetObjectValue(ResourceManager.GetObject("Pic_Addressbook", resourceCulture));
                return (Bitmap)RuntimeHelpers.GetObjectValue(@object);
            }
        }

        internal static Bitmap Pic_Backup
        {
            get
            {
                object @object = RuntimeHelpers.GetObjectValue(ResourceManager.GetObject("Pic_Backup", resourceCulture));
                return (Bitmap)RuntimeHelpers.GetObjectValue(@object);
            }
        }

        internal static Bitmap Pic_Folder
        {
            get
            {
                object @object = RuntimeHelpers.GetObjectValue(ResourceManager.GetObject("Pic_Folder", resourceCulture));
                return (Bitmap)RuntimeHelpers.GetObjectValue(@object);
            }
        }

        internal static Bitmap Pic_Memory
        {
            get
            {
                object @object = RuntimeHelpers.GetObjectValue(ResourceManager.GetObject("Pic_Memory", resourceCulture));
                return (Bitmap)RuntimeHelpers.GetObjectValue(@object);
            }
        }

        internal static string Readme
        {
            get
            {
                return ResourceManager.GetString("Readme", resourceCulture);
            }
        }

        internal static Bitmap UpdaterPic
        {
            get
            {
                object @object = RuntimeHelpers.GetObjectValue(ResourceManager.GetObject("UpdaterPic", resourceCulture));
                return (Bitmap)RuntimeHelpers.GetObjectValue(@object);
            }
        }

        internal static string worning
        {
            get
            {
                return ResourceManager.GetString("worning", resourceCulture);
            }
        }
    }
}
