/*
 * Marks a configuration field as a file path and supplies the property type that resolves it.
 * FilePathConfigProperty turns stored text into a usable path by resolving entries that begin with
 * a period against the directory of Source. SetDesignerValue does the reverse: it uses
 * PathUtils.ToRelativePath to rewrite absolute paths picked in the designer. The nested
 * FileNameEditor opens a reused OpenFileDialog, preloaded from the current value and filtered by
 * the attribute's Filter, and hands the chosen file name back.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Drawing.Design;

namespace ELBEFEN.Dravimex.Config
{
    public class FilePathAttribute : ConfigPropertyAttribute
    {
        private string _filter = null;

        public FilePathAttribute()
            : base()
        {
            // Intentially Empty
        }

        public FilePathAttribute(string configKey)
            : base(configKey)
        {
            // Intentially Empty
        }

        public FilePathAttribute(string category, string configKey)
            : base(category, configKey)
        {
            // Intentially Empty
        }

        /// <summary>
        /// Filter text for OpenFileDialog.Filter, in that dialog's "Description|pattern" form; if
        /// it is null or empty, the editor falls back to all files.
        /// </summary>
        public string Filter
        {
            get { return _filter; }
            set { _filter = value; }
        }

        #region [ Inherited Methods ]

        internal override ConfigProperty CreateConfigProperty(ConfigKey configKey, object sourceObject, FieldInfo sourceField)
        {
            return new FilePathConfigProperty(configKey, this, sourceObject, sourceField);
        }

        #endregion

        #region [ Nested Classes ]

        private class FilePathConfigProperty : StringConfigProperty
        {
            FileNameEditor _editor;

            internal FilePathConfigProperty(ConfigKey configKey, ConfigPropertyAttribute attrib, object sourceObject, FieldInfo sourceField)
                : base(configKey, attrib, sourceObject, sourceField)
            {
                // Intentially Empty
            }

            /// <summary>
            /// Blank or null input yields the directory of Source itself. Text beginning with a
            /// period covers both ".\x" and "..\x"; it is combined with that directory and
            /// normalized, so Source "C:\cfg\app.config" and ".\logs\run.txt" give
            /// "C:\cfg\logs\run.txt". Any other text is returned trimmed but otherwise unchanged.
            /// </summary>
            protected override string ConvertToApplicationValue(object value)
            {
                if (value == null || String.IsNullOrEmpty(value.ToString().Trim()))
                    return System.IO.Path.GetDirectoryName(Source);

                string path = value.ToString().Trim();

                if (path.StartsWith("."))  // If relative path, concatonate
                    return System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Source), path));
                else
                    return path;
            }

            protected internal override string DesignerDescription
            {
                get
                {
                    return AppendDescriptions(base.DesignerDescription, "Enter a full or relative path to the desired file. Relative paths must begin with a period (.)");
                }
            }

            protected override bool DesignerUsesConfigValue
            {
                get
                {
                    return true;
                }
            }

            /// <summary>
            /// Built once per property and cached, so its OpenFileDialog and the folder it last
            /// showed persist between edits.
            /// </summary>
            protected internal override UITypeEditor GetDesignerEditor()
            {
                if (_editor == null)
                    _editor = new FileNameEditor(this);

                return _editor;
            }

            /// <summary>
            /// Empty or null values pass straight through, and text already starting with a period
            /// is stored as typed. Anything else, such as the absolute path FileNameEditor returns,
            /// is rewritten against the directory of Source before the base stores it. This keeps
            /// the stored value in the relative form that ConvertToApplicationValue resolves.
            /// </summary>
            protected internal override void SetDesignerValue(object value)
            {
                string path = null;

                if (value == null || value.ToString().Length == 0)
                {
                    base.SetDesignerValue(value);
                    return;
                }

                path = value.ToString();

                if (path.StartsWith("."))  // If relative path, concatonate
                    base.SetDesignerValue(value);
                else
                    base.SetDesignerValue(PathUtils.ToRelativePath(System.IO.Path.GetDirectoryName(Source), path));
            }

            #region [ Nested Classes ]

            private class FileNameEditor : System.Drawing.Design.UITypeEditor
            {
                FilePathConfigProperty _property;
                System.Windows.Forms.OpenFileDialog _openFileDialog = null;

                public FileNameEditor(FilePathConfigProperty property)
                {
                    _property = property;
                }

                public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value)
                {
                    // The dialog is shown only when the host supplies a Windows Forms editor
                    // service; otherwise the value is returned unchanged. The dialog is created on
                    // first use, so InitializeDialog applies the filter once per editor.
                    if (provider != null && (System.Windows.Forms.Design.IWindowsFormsEditorService)provider.GetService(typeof(System.Windows.Forms.Design.IWindowsFormsEditorService)) != null)
                    {
                        if (_openFileDialog == null)
                        {
                            _openFileDialog = new System.Windows.Forms.OpenFileDialog();
                            InitializeDialog(_openFileDialog);
                        }

                        if (value is string && ((string)value).Length > 0)
                        {
                            string filename = (string)value;

                            // Relative entries are resolved the same way as in
                            // ConvertToApplicationValue, so the dialog opens in the folder they
                            // actually point to.
                            if (filename.StartsWith("."))  // If relative path, concatonate
                                filename = System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_property.Source), filename));

                            // Path characters rejected by GetDirectoryName or GetFileName throw
                            // here; the exception is swallowed so the dialog still opens, just
                            // without a preset location.
                            try
                            {
                                _openFileDialog.InitialDirectory = System.IO.Path.GetDirectoryName(filename);
                                _openFileDialog.FileName = System.IO.Path.GetFileName(filename);
                            }
                            catch
                            {
                                // Ignore Exceptions
                            }
                        }

                        // Cancelling keeps the incoming value; OK returns the absolute path, which
                        // SetDesignerValue then makes relative.
                        if (_openFileDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                            value = _openFileDialog.FileName;
                    }

                    return value;
                }

                public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
                {
                    return UITypeEditorEditStyle.Modal;
                }

                /// <summary>
                /// Null when the property came from another attribute type, which InitializeDialog
                /// treats as having no filter.
                /// </summary>
                private FilePathAttribute FilePathAttribute
                {
                    get { return _property.SourceAttribute as FilePathAttribute; }
                }

                protected virtual void InitializeDialog(System.Windows.Forms.OpenFileDialog openFileDialog)
                {
                    if (FilePathAttribute != null && !String.IsNullOrEmpty(FilePathAttribute.Filter))
                        openFileDialog.Filter = FilePathAttribute.Filter;
                    else
                        openFileDialog.Filter = "All Files|*.*";

                    openFileDialog.Title = "Select File";
                }
            }

            #endregion
        }
        #endregion
    }
}
