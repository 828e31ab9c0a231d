namespace GALVEFEN.AEUCSSqlWriter.Properties {
    /// <summary>
    ///   Klasa zasobu wersji ze zlokalizacją itp.
    /// </summary>
    // Ta klasa została automatycznie wygenerowana za pomocą narzędzia StronglyTypedResourceBuilder
    // klasa za pomocą narzędzia takiego jak ResGen lub Visual Studio.
    // Aby dodać lub usunąć składową, edytuj plik ResX i uruchom element ResGen ponownie
    // z opcją /str lub ponownie utwórz projekt programu VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }
        
        /// <summary>
        ///   Meta informacje wersji dla tej klasy.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("AEUCSSqlWriter.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Alternatywnie przesłonięta właściwość CurrentUICulture dla wszystkich
        ///   operacji przeszukiwania zasobu za pomocą tej silnie wpisanej klasy zasobu.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string ERR_COLNAME_MISSING {
            get {
                return ResourceManager.GetString("ERR_COLNAME_MISSING", resourceCulture);
            }
        }
        
        internal static string ERR_DBOPEN {
            get {
                return ResourceManager.GetString("ERR_DBOPEN", resourceCulture);
            }
        }
        
        internal static string ERR_INITIALIZE {
            get {
                return ResourceManager.GetString("ERR_INITIALIZE", resourceCulture);
            }
        }
        
        internal static string ERR_INVALID_CFG {
            get {
                return ResourceManager.GetString("ERR_INVALID_CFG", resourceCulture);
            }
        }
        
        internal static string ERR_INVALID_CFG2 {
            get {
                return ResourceManager.GetString("ERR_INVALID_CFG2", resourceCulture);
            }
        }
        
        internal static string ERR_LOGNAME {
            get {
                return ResourceManager.GetString("ERR_LOGNAME", resourceCulture);
            }
        }
        
        internal static string ERR_MESSAGE {
            get {
                return ResourceManager.GetString("ERR_MESSAGE", resourceCulture);
            }
        }
        
        internal static string ERR_MISSING_CFG {
            get {
                return ResourceManager.GetString("ERR_MISSING_CFG", resourceCulture);
            }
        }
        
        internal static string ERR_RESOURCE_NOTFOUND {
            get {
                return ResourceManager.GetString("ERR_RESOURCE_NOTFOUND", resourceCulture);
            }
        }
        
        internal static string ERR_UCS_DATECONVERT {
            get {
                return ResourceManager.GetString("ERR_UCS_DATECONVERT", resourceCulture);
            }
        }
        
        internal static string ERR_UCSDATA_NOTFOUND {
            get {
                return ResourceManager.GetString("ERR_UCSDATA_NOTFOUND", resourceCulture);
            }
        }
        
        internal static string ERR_UCSRECORD_NOTFOUND {
            get {
                return ResourceManager.GetString("ERR_UCSRECORD_NOTFOUND", resourceCulture);
            }
        }
    }
}
