/*
 * Gives typed access to a resource set embedded in this assembly. A ResourceManager is built on
 * first use from the resource base name and the assembly, and Version reads the string stored
 * under "Version" for the culture held in Culture.
 */
namespace QuaroFen.MultiIso.CFReader.Properties {
    using System;
    using System.Diagnostics;
    using System.Reflection;
    using System.Resources;
    using System.Globalization;
    using System.ComponentModel;
    
    
    [DebuggerNonUserCodeAttribute()]
    internal class Resources {
        
        private static ResourceManager resourceMan;
        
        private static CultureInfo resourceCulture;
        
        internal Resources() {
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager {
            get {
                // Created lazily without a lock, so concurrent first calls may each build a
                // manager; the field keeps whichever is assigned last.
                if (object.ReferenceEquals(resourceMan, null)) {
                    ResourceManager temp = new ResourceManager("QuaroFen.MultiIso.CFReader.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string Version {
            get {
                // With a null resourceCulture, GetString uses the current UI culture, and a
                // missing key gives null.
                return ResourceManager.GetString("Version", resourceCulture);
            }
        }
    }
}
