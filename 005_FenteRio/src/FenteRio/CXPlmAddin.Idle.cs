using System;
using Autodesk.Windows;
using pmApp = Autodesk.AutoCAD.ApplicationServices.Application;
using Acad = Autodesk.AutoCAD.Interop;

namespace FenteRio
{
    public partial class CXPlmAddin
    {
        /// <summary>
        /// First Idle after Initialize: starts the add-in once (menus, engines, start event) and hooks the
        /// document, drawing and ribbon handlers of this class.
        /// </summary>
        private void Application_OnIdle(object sender, EventArgs e)
        {
            Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle -= new EventHandler(Application_OnIdle);
            if (appeventsactivatet) return;
            appeventsactivatet = true;
            AddinStart();
            pmApp.DocumentManager.DocumentCreated += DocumentManager_DocumentToBeCreated;
            pmApp.DocumentManager.DocumentToBeDestroyed += DocumentManager_DocumentToBeDestroyed;
            Acad.AcadApplication acad = (Acad.AcadApplication)pmApp.AcadApplication;
            acad.NewDrawing += app_NewDrawing;
            acad.EndSave += app_EndSave;
            ComponentManager.ItemInitialized += ComponentManager_ItemInitialized;
        }

        /// <summary>AutoCAD is about to quit: the exit event goes to the engines.</summary>
        private void Application_QuitWillStart(object sender, EventArgs e)
        {
            AddinExit();
        }
    }
}
