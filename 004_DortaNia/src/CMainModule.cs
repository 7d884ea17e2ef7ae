/*
 * Exposes the operations that CScriptEngine.RunMacro reaches by name through late binding, so the
 * name string a caller passes has to match one of these public members. Renaming a member breaks
 * that dispatch. Every entry point takes the two parameter lists the dispatcher supplies and runs
 * one static module operation. Any exception from that operation is passed to
 * CUtilities.errorhandler.
 */
namespace DortaNia
{
    using System;
    using System.Runtime.InteropServices;

    using DortaNia.Modules;

    using CalroTec;

    [ComVisible(false)]
    public class CMainModule
    {
        public void Save(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                CSave.Save();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        /// <summary>
        /// The name string given to RunMacro must match this member, so lowercase names such as
        /// open are part of that contract.
        /// </summary>
        public void open(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                COpen.Open();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }
        public void show(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                CShow.Show();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        public void search(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                CSearch.Search();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        public void checkout(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                CCheckout.Checkout();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        public void undocheckout(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                CUndoCheckout.UndoCheckout();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        public void getversion(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                // This is the same operation as getlatestversion, except that false is passed to
                // CGetVersion.GetVersion.
                CGetVersion.GetVersion(false);
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        public void getlatestversion(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                // Passing true is the only difference from getversion.
                CGetVersion.GetVersion(true);
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }

        public void ShowCard(IParameterList pInput, IParameterList pOutput)
        {
            try
            {
                CShowCard.ShowCard();
            }
            catch (Exception ex)
            {
                CUtilities.errorhandler(ex);
            }
        }
    }
}
