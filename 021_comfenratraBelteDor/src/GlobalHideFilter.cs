/*
 * Holds the settings of one hide filter as plain get/set properties with no logic of its own: the
 * property reached through FenraTraPropertyPath and PropertyName is compared with HideValue, with
 * an icon, message and tooltip for display and an untyped FilterDescriptor slot.
 */
using System;
using System.Drawing;

namespace com.fenratra.BelteDor
{
    public class GlobalHideFilter
    {
        private String _Name;
        private String _FenraTraPropertyPath;
        private String _PropertyName;
        private String _HideValue;
        /// <summary>
        /// Editing is on by default while IsActivated starts off, so a new filter is editable but
        /// inactive until something switches it on.
        /// </summary>
        private Boolean _IsEditable = true;
        private Bitmap _Icon;
        private string _Message;
        private Boolean _IsActivated = false;
        private object _FilterDescriptor;
        private String _ToolTip;

        public String Name { get => _Name; set => _Name = value; }
        public String FenraTraPropertyPath { get => _FenraTraPropertyPath; set => _FenraTraPropertyPath = value; }
        public String PropertyName { get => _PropertyName; set => _PropertyName = value; }
        public String HideValue { get => _HideValue; set => _HideValue = value; }
        public Boolean IsEditable { get => _IsEditable; set => _IsEditable = value; }
        public Bitmap Icon { get => _Icon; set => _Icon = value; }
        public string Message { get => _Message; set => _Message = value; }
        public bool IsActivated { get => _IsActivated; set => _IsActivated = value; }
        public object FilterDescriptor { get => _FilterDescriptor; set => _FilterDescriptor = value; }
        public String ToolTip { get => _ToolTip; set => _ToolTip = value; }
    }
}
