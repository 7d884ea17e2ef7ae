/*
 * Builds the list of view models that a control strip shows from a table of field collections, and
 * runs the macros bound to a button when it is clicked. GenerateControlStripItems clears Items,
 * then reads each row's Type field. It appends a separator, or a button if the row is enabled and
 * its icon loads, and skips every other row. Each button carries a script engine, a callback,
 * optional pre and post user exits and the parent identifier, and BTN_CLICK passes these to the
 * macros. Items is an observable collection, so bound controls see each clear and add.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Controls;
using System.Windows.Media;
using System.Threading.Tasks;
using com.fenratra.BelteDor.UserControls;

namespace com.fenratra.BelteDor.ControlStrip
{
    public class FenraTraControlStrip
    {

        public ObservableCollection<BaseViewModel> Items { get; set; }

        public FenraTraControlStrip()
        {
            this.Items = new ObservableCollection<BaseViewModel>();
        }

        /// <summary>
        /// Rows without a Type field are skipped. The match ignores case, so "Button" and "BUTTON"
        /// both produce a button, while only the literal "seperator" produces a separator.
        /// </summary>
        public void GenerateControlStripItems(CalroTec.ITable controlStripDefinition, string controlStripParentIdentifier)
        {
            Items.Clear();

            // The root folder is read under two spellings of the variable name. The lower-case one
            // is tried only when the first is missing or empty.
            string fenraTraRootDir = Environment.GetEnvironmentVariable("FenraTraRootDir");

            if (String.IsNullOrEmpty(fenraTraRootDir))
                fenraTraRootDir = Environment.GetEnvironmentVariable("fenraTraRootDir");

            // The folder ends in a backslash so an icon name can be appended directly. For
            // example, root D:\Root gives D:\Root\Graphics\, and icon save.png gives
            // D:\Root\Graphics\save.png.
            string graphicsFolder = System.IO.Path.Combine(fenraTraRootDir, @"Graphics\");

            foreach (CalroTec.IFieldCollection fieldCollection in controlStripDefinition.FieldCollectionTable)
            {
                CalroTec.IField field = fieldCollection.getItemByName("Type");
                if (field == null) continue;

                string type = field.StringValue;
                switch (type.ToLower())
                {
                    case "seperator":
                        this.Items.Add(new SeparatorViewModel());
                        break;
                    case "button":
                        ButtonViewModel button = new ButtonViewModel();
                        
                        // A missing or unparsable Enabled value leaves isEnabled false, so that
                        // row is dropped. The continue below moves on to the next row, not just
                        // out of the switch.
                        bool isEnabled = false;
                        bool.TryParse(fieldCollection.getItemByName2("Enabled"), out isEnabled);
                        // if not enabled do not add
                        if (isEnabled == false)
                            continue;

                        // set button viewmodel items
                        button.Type = type;
                        button.ParentIdentifier = controlStripParentIdentifier;
                        button.ScriptEngine     = fieldCollection.getItemByName2("ScriptEngine");
                        button.PreActionUserExit = fieldCollection.getItemByName2("PreActionUserExit");
                        button.PostActionUserExit = fieldCollection.getItemByName2("PostActionUserExit");
                        button.CallBackMethod   = fieldCollection.getItemByName2("Callback");
                        button.Text             = fieldCollection.getItemByName2("Text");
                        button.ToolTip          = fieldCollection.getItemByName2("ToolTip");

                        // find image to use
                        
                            try
                            {
                                ImageBrush img = new ImageBrush();
                                // If building the absolute URI or the bitmap throws, the catch
                                // skips the whole row, so a button whose icon cannot be loaded is
                                // never added.
                                img.ImageSource = new System.Windows.Media.Imaging.BitmapImage(new Uri(graphicsFolder + fieldCollection.getItemByName2("Icon"), UriKind.Absolute));
                                // Stretch.None draws the icon at its own size.
                                img.Stretch = System.Windows.Media.Stretch.None;
                                button.Image     = img;
                                button.ImagePath = graphicsFolder + fieldCollection.getItemByName2("Icon");
                            }
                            catch (Exception)
                            {
                                continue;
                            }
                        
                        this.Items.Add(button);
                        break;
                    default:
                        // Any type not matched above, including text boxes, adds nothing.
                        continue;
                }
            }
        }
}

    /// <summary>
    /// Holds the settings shared by all strip items. These auto-properties do not raise
    /// PropertyChanged; only the subclass properties that call OnPropertyChanged do.
    /// </summary>
    public class BaseViewModel : INotifyPropertyChanged
    {
        public string ScriptEngine { get; set; }

        public string CallBackMethod { get; set; }

        public bool IsEnabled { get; set; }

        public string Type { get; set; }

        public string PreActionUserExit { get; set; }

        public string PostActionUserExit { get; set; }

        public string ParentIdentifier { get; set; }


        /// <summary>
        /// Raises PropertyChanged with the given name only when at least one handler is attached.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

    }

    public class ButtonViewModel : BaseViewModel
    {
        private string text;
        public Telerik.Windows.Controls.DelegateCommand BTNClickCommand { get;set; }

        public ButtonViewModel()
        {
            // The command ignores its parameter and starts BTN_CLICK without awaiting it, so the
            // command returns while the macros are still running.
            this.BTNClickCommand = new Telerik.Windows.Controls.DelegateCommand(x =>
                {
                    BTN_CLICK();
                }
            );
        }

        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                text = value;
                OnPropertyChanged("Text");
            }
        }


        private ImageBrush image;

        public ImageBrush Image
        {
            get
            {
                return image;
            }
            set
            {
                image = value;
                OnPropertyChanged("Image");
            }
        }


        private string imagePath;

        public string ImagePath
        {
            get
            {
                return imagePath;
            }
            set
            {
                imagePath = value;
                OnPropertyChanged("ImagePath");
            }
        }

        private string toolTip;

        public string ToolTip
        {
            get
            {
                return toolTip;
            }
            set
            {
                toolTip = value;
                OnPropertyChanged("ToolTip");
            }
        }

        /// <summary>
        /// Builds one input list that holds the parent identifier twice: as a plain field, and
        /// inside a structure named EdgeBarPageIdentifier. It then runs the pre exit, the callback
        /// and the post exit in that order, each on the thread pool and each awaited before the
        /// next starts. The lambdas capture pInput and pOutput, so if a macro replaces either
        /// through ref, the next macro gets the new object. Any exception, from setup or from a
        /// macro, is caught and shown in a message box, and the remaining macros are not run.
        /// </summary>
        private async void BTN_CLICK() {

            try {
                SolmeTro.CXPlmUtilities iUtilities  = new SolmeTro.CXPlmUtilities();
                CalroTec.IParameterList pOutput     = new CalroTec.CParameterList();
                CalroTec.IParameterList pInput      = new CalroTec.CParameterList();
                
                pInput.FieldCollection.AddField("EdgeBarIdentifier", this.ParentIdentifier);

                var newStructure = new CalroTec.CStructure();
                newStructure.Name = "EdgeBarPageIdentifier";
                CalroTec.IStructure innerStructure = newStructure;

                innerStructure.Add(new CalroTec.CField() {
                    Name = "EdgeBarIdentifier",
                    Value = this.ParentIdentifier
                });

                pInput.StructureCollection.Add(innerStructure);

                // Empty or whitespace-only exits are skipped, but the callback always runs.
                if (!string.IsNullOrWhiteSpace(this.PreActionUserExit)) {
                    await Task.Run(() => iUtilities.RunMacro(ScriptEngine, PreActionUserExit, ref pInput, ref pOutput));
                }

                await Task.Run(() => iUtilities.RunMacro(ScriptEngine, CallBackMethod, ref pInput, ref pOutput));

                if (!string.IsNullOrWhiteSpace(this.PostActionUserExit)) {
                    await Task.Run(() => iUtilities.RunMacro(ScriptEngine, PostActionUserExit, ref pInput, ref pOutput));
                }

            }
            catch( Exception e )
            {
                FenraTraMessageBox.Show("FenraTraControlStrip::BTN_Click - " + e.ToString(),"Attention", false, null, FenraTraMessageBox.PictureArt.Info );
            }
        }

    }

    public class SeparatorViewModel : BaseViewModel
    {

    }

    /// <summary>
    /// Text raises PropertyChanged, so a bound text box follows changes made in code.
    /// </summary>
    public class TextBoxViewModel : BaseViewModel
    {
        private string text;

        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                text = value;
                OnPropertyChanged("Text");
            }
        }
    }
}
