using System;
using System.Drawing;

namespace com.fenratra.BelteDor
{
    /// <summary>
    /// Rule for checking rows: the value at PropertyName (reached via FenraTraPropertyPath) is
    /// compared with SuccessValue; Message and Icon describe a failed check. Flags default to off,
    /// so a fresh instance shows no icon, is not skipped on save and leaves the row enabled.
    /// </summary>
    public class CheckInstruction
    {
        private String _Name;
        private String _FenraTraPropertyPath;
        private String _PropertyName;
        private String _SuccessValue;
        private Boolean _IgnoreTransferModelModified = false;
        private String _Message;
        private Boolean _ShowIcon = false;
        private Bitmap _Icon;
        private Boolean _IgnoreOnSave = false;
        private Boolean _DisableRow = false;

        public String Name { get => _Name; set => _Name = value; }
        public String FenraTraPropertyPath { get => _FenraTraPropertyPath; set => _FenraTraPropertyPath = value; }
        public String PropertyName { get => _PropertyName; set => _PropertyName = value; }
        public String SuccessValue { get => _SuccessValue; set => _SuccessValue = value; }
        public String Message { get => _Message; set => _Message = value; }
        public Bitmap Icon { get => _Icon; set => _Icon = value; }
        public Boolean ShowIcon { get => _ShowIcon; set => _ShowIcon = value; }
        public Boolean IgnoreTransferModelModified { get => _IgnoreTransferModelModified; set => _IgnoreTransferModelModified = value; }
        public Boolean IgnoreOnSave { get => _IgnoreOnSave; set => _IgnoreOnSave = value; }
        public Boolean DisableRow { get => _DisableRow; set => _DisableRow = value; }

    }
}
