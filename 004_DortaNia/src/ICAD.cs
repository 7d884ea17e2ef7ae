/*
 * Declares the CAD-side operations the integration relies on. These are getting the active project
 * or opening one as an IXPlmDocument, filling a ProjectArchive with its files, backing up to a zip
 * path, generating requested outputs, applying property mapping rules, and reading a project or
 * variant bill of materials.
 */
using System.Runtime.InteropServices;
using CalroTec;
using GarleVo.SWPCB;
using System.Collections.Generic;
using SolidworksPCBCommon;
using SolidworksPCBCommon.Rules;
using System.Diagnostics.Contracts;

namespace DortaNia
{
    #pragma warning disable IDE1006
    [ComVisible(false)]
    public interface ICAD
    #pragma warning restore IDE1006
    {
        IXPlmDocument GetActiveProject();

        void GetProjectFiles(ProjectArchive projectArchive);

        IXPlmDocument OpenProject(string projectLocation, bool resetProjectVaultGUID = false);

        IXPlmDocument BackupProject(string projectFilePath, string zipPath);

        List<Output> GenerateOutputs(string projectFilePath, List<Output> outputsForGeneration);

        void SetProperties(BaseIntegrationObject integrationObject, List<PropertyMappingRule> propertyValues);

        List<Component> GetVariantBom(string projectFilePath, string variantId);

        List<Component> GetProjectBom(string projectFilePath);
    }
}
