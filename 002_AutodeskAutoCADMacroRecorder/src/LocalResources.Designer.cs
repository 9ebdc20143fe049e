#pragma warning disable 1591

namespace Autodesk.AutoCAD.MacroRecorder {
    /// <summary>
    ///   一个强类型的资源类，用于查找本地化的字符串等。
    /// </summary>
    // 此类是由 StronglyTypedResourceBuilder
    // 类通过类似于 ResGen 或 Visual Studio 的工具自动生成的。
    // 若要添加或移除成员，请编辑 .ResX 文件，然后重新运行 ResGen
    // (以 /str 作为命令选项)，或重新生成 VS 项目。
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class LocalResources {
        private static global::System.Resources.ResourceManager resourceMan;
        private static global::System.Globalization.CultureInfo resourceCulture;
        internal LocalResources() {
        }
        /// <summary>
        ///   返回此类使用的、缓存的 ResourceManager 实例。
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
		internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Autodesk.AutoCAD.MacroRecorder.LocalResources", typeof(LocalResources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        /// <summary>
        ///   使用此强类型资源类，为所有资源查找
        ///   重写当前线程的 CurrentUICulture 属性。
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
        internal static string BUBBLE_CONTENT {
            get {
                return ResourceManager.GetString("BUBBLE_CONTENT", resourceCulture);
            }
        }
        internal static string BUBBLE_CONTENT_EXTENDED {
            get {
                return ResourceManager.GetString("BUBBLE_CONTENT_EXTENDED", resourceCulture);
            }
        }
        internal static string BUBBLE_TITLE {
            get {
                return ResourceManager.GetString("BUBBLE_TITLE", resourceCulture);
            }
        }
        internal static string CANNOT_CONTINUE_PLAYBACK {
            get {
                return ResourceManager.GetString("CANNOT_CONTINUE_PLAYBACK", resourceCulture);
            }
        }
        internal static string CANNOT_PLAY_MODEL_SPACE {
            get {
                return ResourceManager.GetString("CANNOT_PLAY_MODEL_SPACE", resourceCulture);
            }
        }
        internal static string CANNOT_PLAY_PAPER_SPACE {
            get {
                return ResourceManager.GetString("CANNOT_PLAY_PAPER_SPACE", resourceCulture);
            }
        }
        internal static string COLOR_OTHER {
            get {
                return ResourceManager.GetString("COLOR_OTHER", resourceCulture);
            }
        }
        internal static string COMMAND_FAILED {
            get {
                return ResourceManager.GetString("COMMAND_FAILED", resourceCulture);
            }
        }
        internal static string COMMAND_PLAYBACK_ERROR {
            get {
                return ResourceManager.GetString("COMMAND_PLAYBACK_ERROR", resourceCulture);
            }
        }
        internal static string DEFAULT_MACRO_NAME_FORMAT {
            get {
                return ResourceManager.GetString("DEFAULT_MACRO_NAME_FORMAT", resourceCulture);
            }
        }
        internal static string ERROR_EDIT_IN_MEMORY {
            get {
                return ResourceManager.GetString("ERROR_EDIT_IN_MEMORY", resourceCulture);
            }
        }
        internal static string ERROR_FILE_OSRESERVED {
            get {
                return ResourceManager.GetString("ERROR_FILE_OSRESERVED", resourceCulture);
            }
        }
        internal static string ERROR_FILE_READONLY {
            get {
                return ResourceManager.GetString("ERROR_FILE_READONLY", resourceCulture);
            }
        }
        internal static string ERROR_FOLDER_ACCESS_DENIED {
            get {
                return ResourceManager.GetString("ERROR_FOLDER_ACCESS_DENIED", resourceCulture);
            }
        }
        internal static string GET_INPUT_KEY_CANCEL {
            get {
                return ResourceManager.GetString("GET_INPUT_KEY_CANCEL", resourceCulture);
            }
        }
        internal static string GET_INPUT_KEY_ENTER {
            get {
                return ResourceManager.GetString("GET_INPUT_KEY_ENTER", resourceCulture);
            }
        }
        internal static string INVALID_CHAR_MSG {
            get {
                return ResourceManager.GetString("INVALID_CHAR_MSG", resourceCulture);
            }
        }
        internal static string MACRO_UNREADABLE {
            get {
                return ResourceManager.GetString("MACRO_UNREADABLE", resourceCulture);
            }
        }
        internal static string MISSING_LISP {
            get {
                return ResourceManager.GetString("MISSING_LISP", resourceCulture);
            }
        }
        internal static string NAME_ALREADY_EXIST {
            get {
                return ResourceManager.GetString("NAME_ALREADY_EXIST", resourceCulture);
            }
        }
        internal static string NAME_CONFLICT_COMMAND_MSG {
            get {
                return ResourceManager.GetString("NAME_CONFLICT_COMMAND_MSG", resourceCulture);
            }
        }
        internal static string NAME_OVERWRITE_MSG {
            get {
                return ResourceManager.GetString("NAME_OVERWRITE_MSG", resourceCulture);
            }
        }
        internal static string NAME_TOO_LONG_MG {
            get {
                return ResourceManager.GetString("NAME_TOO_LONG_MG", resourceCulture);
            }
        }
        internal static string NESTED_MACRO_COMMAND {
            get {
                return ResourceManager.GetString("NESTED_MACRO_COMMAND", resourceCulture);
            }
        }
        internal static string OPMERROR_FAILED {
            get {
                return ResourceManager.GetString("OPMERROR_FAILED", resourceCulture);
            }
        }
        internal static string OPMERROR_FILTER_OBJECT_NOT_FOUND {
            get {
                return ResourceManager.GetString("OPMERROR_FILTER_OBJECT_NOT_FOUND", resourceCulture);
            }
        }
        internal static string OPMERROR_INVALID_PROPERTY {
            get {
                return ResourceManager.GetString("OPMERROR_INVALID_PROPERTY", resourceCulture);
            }
        }
        internal static string OPMERROR_PLAYBACK_ERROR {
            get {
                return ResourceManager.GetString("OPMERROR_PLAYBACK_ERROR", resourceCulture);
            }
        }
        internal static string PLAYBACK_COMPLETE_MSG {
            get {
                return ResourceManager.GetString("PLAYBACK_COMPLETE_MSG", resourceCulture);
            }
        }
        internal static string PRODUCT_VERSION {
            get {
                return ResourceManager.GetString("PRODUCT_VERSION", resourceCulture);
            }
        }
        internal static string REMOVE_DIALOG {
            get {
                return ResourceManager.GetString("REMOVE_DIALOG", resourceCulture);
            }
        }
        internal static string REMOVE_OPM_NODE {
            get {
                return ResourceManager.GetString("REMOVE_OPM_NODE", resourceCulture);
            }
        }
        internal static string SPECIFY_BASE_POINT {
            get {
                return ResourceManager.GetString("SPECIFY_BASE_POINT", resourceCulture);
            }
        }
    }
}

#pragma warning restore 1591
