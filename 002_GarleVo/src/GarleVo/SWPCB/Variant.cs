/*
 * Names a project variant by Id and records the project it belongs to. That project can only be
 * given through the constructor, since Project has no setter.
 */
using System.Runtime.InteropServices;
using SolidworksPCBCommon;


namespace GarleVo.SWPCB
{
    [ComVisible(false)]
    public class Variant : BaseIntegrationObject
    {
        private Project _project;
        private string _id;

        /// <summary>
        /// Leaves both Project and Id null.
        /// </summary>
        public Variant()
        {
        }

        public Variant(string id, Project project)
        {
            _project = project;
            _id = id;
        }

        public Project Project
        {
            get
            {
                return _project;
            }
        }

        public string Id
        {
            get
            {
                return _id;
            }
            set
            {
                _id = value;
            }
        }
    }
}
