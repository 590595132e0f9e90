/*
 * Works like the Properties.Resources accessor but is bound to the separate Resource1 resource
 * set. It builds its ResourceManager on first use and reads the "Version" string for the culture
 * held in Culture.
 */
namespace QuaroFen.MultiIso.CFReader {
    using System;
    using System.Diagnostics;
    using System.Reflection;
    using System.Resources;
    using System.Globalization;
    using System.ComponentModel;
    
    
    [DebuggerNonUserCodeAttribute()]
    internal class Resource1 {
        
        private static ResourceManager resourceMan;
        
        private static CultureInfo resourceCulture;
        
        internal Resource1() {
        }
        
        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager {
            get {
                // Created lazily without a lock, so concurrent first calls may each build a
                // manager and the last assignment wins.
                if (object.ReferenceEquals(resourceMan, null)) {
                    ResourceManager temp = new ResourceManager("QuaroFen.MultiIso.CFReader.Resource1", typeof(Resource1).Assembly);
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
                // A null culture means the current UI culture is used, and a missing "Version"
                // entry returns null.
                return ResourceManager.GetString("Version", resourceCulture);
            }
        }
    }
}
