/*
 * Picks the data template for each control-strip item by its view-model type. Button, text box and
 * separator view models get the matching template property, and any other item falls back to the
 * base selector's choice.
 */
using System.Windows;
using System.Windows.Controls;

namespace com.fenratra.BelteDor.ControlStrip
{
    public class ControlStripTemplateSelector : DataTemplateSelector
    {
        public DataTemplate ButtonTemplate
        {
            get;
            set;
        }

        public DataTemplate TextBoxTemplate
        {
            get;
            set;
        }

        public DataTemplate SeparatorTemplate
        {
            get;
            set;
        }

        /// <summary>
        /// The three checks are for sibling types, so at most one of them matches. A template
        /// property left unset is returned as null.
        /// </summary>
        public override DataTemplate SelectTemplate(object item, DependencyObject container)
        {
            if (item is ButtonViewModel)
                return this.ButtonTemplate;

            if (item is TextBoxViewModel)
                return this.TextBoxTemplate;

            if (item is SeparatorViewModel)
                return this.SeparatorTemplate;

            return base.SelectTemplate(item, container);
        }

    }
}
