/*
 * Represents a project's archive file. Its file list is the project's files followed by the
 * archive itself, and its extension defaults to pcbzip.
 */
using System.Collections.Generic;
using SolidworksPCBCommon;

namespace GarleVo.SWPCB
{
    public class ProjectArchive : ProjectFile
    {
        public const string DEFAULT_PROJECT_ARCHIVE_EXTENSION = "pcbzip";

        public ProjectArchive(Project project)
            : base()
        {
            this.Project = project;
        }

        /// <summary>
        /// Leaves Project unset, so GetFilesList returns only the archive until Project is
        /// assigned.
        /// </summary>
        public ProjectArchive()
            : base()
        {
        }

        public override string Extension
        {
            get
            {
                string ext = base.Extension;
                if (!ext.IsEmpty())
                {
                    return ext;
                }
                else
                {
                    // Unlike BomHeader and PcbBoard, no .cvd suffix is added to this default.
                    return DEFAULT_PROJECT_ARCHIVE_EXTENSION;
                }
            }
            set
            {
                base.Extension = value;
            }
        }

        public List<ProjectFile> GetFilesList()
        {
            List<ProjectFile> files = new List<ProjectFile>();
            if (Project != null)
            {
                files.AddRange(Project.GetProjectFilesList());
            }
            files.Add(this);
            return files;
        }

    }
}
