/*
 * Notifies a list of registered script ProgIDs when an AutoCAD drawing changes, with one holder
 * per document. The constructor subscribes to the database's ObjectModified event when the
 * AutoCADEvent_DrawingModifyNotifyActivation property reads "true". The first edit calls
 * DocumentChange, drops that subscription and subscribes to SaveComplete, which re-arms
 * ObjectModified after the save. With a single subscription, a burst of edits therefore sends one
 * notification until the next save completes. DocumentChange sends nothing while the shared
 * Eventblock flag is set, and the public methods let the owner detach or re-attach the handlers.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using SolmeTro;
using CalroTec;
using XPlmComService;

namespace FenteRio
{
    class DocumentHolder
    {
        private readonly Document doc;
        /// <summary>
        /// Configuration and macro host: the caller's instance, or one created and loaded here when
        /// that is null.
        /// </summary>
        private IXPlmUtilities iUtilities;
        /// <summary>
        /// The ProgIDs whose handleEvent macro is called; the caller's list is stored by reference,
        /// so later changes to it are seen on the next notification.
        /// </summary>
        private readonly List<string> m_pProgIDs;
        /// <summary>
        /// Shared with the caller; while its blockEvent flag is true, DocumentChange sends nothing.
        /// </summary>
        private readonly Eventblock blockEvent;
        /// <summary>
        /// Activation setting read once here and reused by Database_SaveComplete to decide whether
        /// to re-arm ObjectModified.
        /// </summary>
        private readonly string sEventValue;

        public DocumentHolder(Document document, ref List<string> pProgIDs, ref IXPlmUtilities util, ref Eventblock blockevent)
        {
            try
            {
                this.doc = document;
                this.m_pProgIDs = pProgIDs;
                this.iUtilities = util;
                this.blockEvent = blockevent;
                // The shared Eventblock receives the utilities exactly as passed, which may be
                // null; an instance created below is not given to it.
                blockevent.iUtilities = util;
                if(iUtilities==null)
                {
                    iUtilities = new CXPlmUtilities();
                    iUtilities.ReadXmlConfigurationFiles();
                }
                sEventValue = iUtilities.GetProperty("AutoCADEvent_DrawingModifyNotifyActivation");
                // A missing property becomes empty so the ToLower call below cannot fail.
                if(sEventValue==null)
                {
                    sEventValue = string.Empty;
                }
                // Case-insensitive match, so "TRUE" or "True" also activate the event; any other
                // value leaves the handler unsubscribed.
                if(sEventValue.ToLower()==("true").ToLower())
                {
                    doc.Database.ObjectModified += new ObjectEventHandler(this.Database_ObjectModified);
                }
            }
            catch (Exception ex)
            {
                // Errors are shown rather than rethrown, so the holder is still created, possibly
                // with fields left unset.
                System.Windows.Forms.MessageBox.Show("Error in FenteRio:DocumentHolder: " + ex.Message + " " + ex.ToString(),
                    "FenteRio");
            }
        }

        public void destroy()
        {
            try
            {
                if(doc != null && doc.Database != null)
                {
                    // Both handlers are removed because either one may be the live subscription,
                    // depending on whether an edit happened since the last save.
                    doc.Database.ObjectModified -= new ObjectEventHandler(this.Database_ObjectModified);
                    doc.Database.SaveComplete -= new DatabaseIOEventHandler(this.Database_SaveComplete);
                }
            }
            catch(Exception ex)
            {
                MessageBox.Show("Error in FenteRio.DocumentHolder.destroy: " + ex.Message + " " + ex.ToString(),
                    "FenteRio");
            }
            
            
        }

        /// <summary>
        /// Runs on the first object change: notifies, then swaps subscriptions so further edits are
        /// ignored until SaveComplete re-arms this handler.
        /// </summary>
        private void Database_ObjectModified(object sender, ObjectEventArgs e)
        {
            try
            {
                if(doc != null)
                {
                    // DocumentChange catches its own errors, so the swap below still happens when
                    // a macro fails.
                    DocumentChange(doc);
                    try
                    {
                        if (doc.Database != null)
                        {
                            doc.Database.SaveComplete += new DatabaseIOEventHandler(this.Database_SaveComplete);
                            doc.Database.ObjectModified -= new ObjectEventHandler(this.Database_ObjectModified);
                        }
                    }
                    catch(Exception) { }
                }
            }
            catch(Exception ex)
            {
                MessageBox.Show("Error in FenteRio.DocumentHolder.Database_ObjectModified: " + ex.Message + " " + ex.ToString(), "FenteRio");
            }
        }
        /// <summary>
        /// Runs once after a save: re-arms ObjectModified only if the cached activation value is
        /// "true", then unsubscribes itself so later saves without edits do nothing.
        /// </summary>
        private void Database_SaveComplete(object sender, DatabaseIOEventArgs e)
        {
            try
            {
                if(doc != null && doc.Database != null)
                {
                    if (sEventValue.ToLower() == ("true").ToLower())
                    {
                        doc.Database.ObjectModified += new ObjectEventHandler(this.Database_ObjectModified);
                    }
                    doc.Database.SaveComplete -= new DatabaseIOEventHandler(this.Database_SaveComplete);
                }
            }
            catch(Exception ex)
            {
                MessageBox.Show("Error in FenteRio.DocumentHolder.Database_SaveComplete: " + ex.Message + " " + ex.ToString(), "FenteRio");
            }
        }
        /// <summary>
        /// Re-reads the activation property instead of using the cached value; each call adds
        /// another subscription, so repeated calls without removeDocumentChangeEvent give duplicate
        /// notifications.
        /// </summary>
        public void addDocumentChangeEvent()
        {
            try
            {
                if (iUtilities == null)
                {
                    iUtilities = new CXPlmUtilities();
                    iUtilities.ReadXmlConfigurationFiles();
                }
                string activation = iUtilities.GetProperty("AutoCADEvent_DrawingModifyNotifyActivation");
                if (activation == null)
                {
                    activation = string.Empty;
                }
                if (doc != null && doc.Database != null && activation.ToLower() == ("true").ToLower())
                {
                    doc.Database.ObjectModified += new ObjectEventHandler(this.Database_ObjectModified);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in FenteRio.DocumentHolder.addDocumentChangeEvent " + ex.Message + " " + ex.ToString(),
                   "FenteRio");
            }
        }
        /// <summary>
        /// Removes only the ObjectModified handler; a pending SaveComplete subscription stays and
        /// will re-arm ObjectModified after the next save.
        /// </summary>
        public void removeDocumentChangeEvent()
        {
            try
            {
                if (doc != null && doc.Database != null)
                {
                    doc.Database.ObjectModified -= new ObjectEventHandler(this.Database_ObjectModified);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in FenteRio.DocumentHolder.removeDocumentChangeEvent " + ex.Message + " " + ex.ToString(),
                   "FenteRio");
            }
        }
        /// <summary>
        /// A second property, AutoCADEvent_DrawingModifyNotify, is checked here, so it and the
        /// activation property must both be "true" for any macro to run.
        /// </summary>
        private void DocumentChange(Document pDocumentObject)
        {
            try
            {
                if (!blockEvent.blockEvent)
                {
                    string pEventName = "AutoCADEvent_DrawingModifyNotify";
                    if(iUtilities==null)
                    {
                        iUtilities = new CXPlmUtilities();
                        iUtilities.ReadXmlConfigurationFiles();
                    }
                    string activation = iUtilities.GetProperty(pEventName);
                    if (!string.IsNullOrEmpty(activation) && activation.ToLower() == "true")
                    {
                        // Each ProgID gets freshly built argument lists and is called in list
                        // order; an exception from one macro stops the rest, since the catch is
                        // outside the loop.
                        for (long i = 0; i < this.m_pProgIDs.Count(); i++)
                        {
                            IParameterList pMethodArguments = new CParameterList();
                            IParameterList pMethodReturns = new CParameterList();
                            IFieldCollection pFieldCollection = new CFieldCollection();
                            IStructureCollection pStructureCollection;
                            IStructure pStructure = new CStructure();
                            pStructureCollection = new CStructureCollection();

                            // For a drawing named Plan.dwg the arguments hold ModelDoc=Plan.dwg
                            // plus an Events structure containing
                            // EventName=AutoCADEvent_DrawingModifyNotify.
                            IField field = new CField();
                            field.Name = "ModelDoc";
                            field.Value = pDocumentObject.Name;
                            pFieldCollection.Add(field);
                            pMethodArguments.FieldCollection = pFieldCollection;

                            field = new CField();
                            field.Name = "EventName";
                            field.Value = pEventName;

                            pStructure.Name = "Events";
                            pStructure.Add(field);
                            pStructureCollection.Add(pStructure);

                            pMethodArguments.StructureCollection = pStructureCollection;
                            // An exact, case-sensitive "extern" routes the call through
                            // CGlobalService; any other value uses the utilities object. The
                            // returns list is never read afterward.
                            if (iUtilities.GetProperty("AutoCADScriptEngine") == "extern")
                            {
                                CGlobalService cS = new CGlobalService();
                                IParameterList arg = pMethodArguments;
                                IParameterList res = pMethodReturns;
                                cS.RunMacro(m_pProgIDs.ElementAt((int)i), "handleEvent", ref arg, ref res);
                            }
                            else
                            {
                                iUtilities.RunMacro(this.m_pProgIDs.ElementAt((Int32)i), "handleEvent",
                                    ref pMethodArguments, ref pMethodReturns);
                            }
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                MessageBox.Show("Error in FenteRio.DocumentHolder.DocumentChange " + ex.Message + " " + ex.ToString(),
                   "FenteRio");
            }
        }
    }
}
