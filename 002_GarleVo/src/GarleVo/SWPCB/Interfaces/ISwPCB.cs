using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace GarleVo.SWPCB.Interfaces
{
    /// <summary>
    /// Hidden from COM because its methods use generic List and Dictionary types, which COM cannot
    /// marshal; only the IGarleVo entry point is exposed to COM clients.
    /// </summary>
    [ComVisible(false)]
    public interface ISwPCB
    {
        /// <summary>
        /// Gets the active (i.e. currently open) PCB project
        /// </summary>
        /// <returns>Active PCB project, if it's open, or null if there is no open project</returns>
        Project GetActiveProject();

        /// <summary>
        /// Gets a project for the specified file path
        /// </summary>
        /// <param name="prjPcbPath">Full path to the project file.</param>
        /// <returns>PCB project or null if the project or its file are not found</returns>
        Project GetProjectByPath(string prjPcbPath);

        /// <summary>
        /// Opens a project from the specified file path.
        /// </summary>
        /// <param name="prjPcbPath">Full path to the project file</param>
        /// <param name="resetVaultGuid">Whether to reset Vault GUID in the project's serialized property records. False by default.</param>
        /// <returns>Opened PCB project</returns>
        Project OpenProject(string prjPcbPath, bool resetVaultGuid = false);

        /// <summary>
        /// Gets the set of PCB project files, as ProjectFile objects
        /// </summary>
        /// <param name="projectID">Identifier of the PCB project.</param>
        /// <returns><code>ProjectFile</code> objects</returns>
        List<ProjectFile> GetProjectFiles(string projectID);

        /// <summary>
        /// Gets the set of generated PCB project files, as ProjectFile objects
        /// </summary>
        /// <param name="projectID">Identifier of the PCB project</param>
        /// <returns><code>ProjectFile</code> objects</returns>
        List<ProjectFile> GetGeneratedFiles(string projectID);

        /// <summary>
        /// Gets a dictionary of PCB project file names and parameters as a deserialized collection of string key-value pairs
        /// </summary>
        /// <param name="projectID">Identifier of the PCB project.</param>
        /// <returns>Dictionary of PCB project file names and parameters as a deserialized collection of string key-value pairs</returns>
        Dictionary<string, string> GetProjectProperties(string projectID);

        /// <summary>
        /// Sets parameters of a PCB project from a deserialized collection of key-value pairs. New parameters can be added and existing ones removed
        /// </summary>
        /// <param name="projectID">Identifier of the PCB project</param>
        /// <param name="properties">Key-value pairs representing the project's properties</param>
        void SetProjectProperties(string projectID, Dictionary<string, string> properties);

        /// <summary>
        /// Opens a project log archive from the specified path in a PCB editor
        /// </summary>
        /// <param name="pathToArchive">Path to the project log archive</param>
        void RestoreProject(string pathToArchive);

        /// <summary>
        /// Saves a project log to an archive
        /// </summary>
        /// <param name="projectID">Id of PCB project to save</param>
        /// <param name="zipPath">Path to the project archive</param>
        /// <returns>Result of the backup operation</returns>
        string BackupProject(string projectID, string zipPath);

        /// <summary>
        /// Gets the collection of variant objects in a project, as <code>Variant</code> objects
        /// </summary>
        /// <param name="projectID">PCB Project identifier</param>
        /// <returns>List of <code>Variant</code> objects</returns>
        List<Variant> GetVariants(string projectID);

        /// <summary>
        /// Gets the list of components in the given variant of a PCB project and their attributes
        /// </summary>
        /// <param name="projectID">PCB Project identifier</param>
        /// <param name="variantID">Variant identifier</param>
        /// <returns>PCB BOM, which contains a list of PCB component states, where each state contains a human-readable name plus associated key-value pair parameters</returns>
        List<Component> GetVariantBom(string projectID, string variantID);

        /// <summary>
        /// Gets the list of components, along with their attributes, for a project in its base configuration
        /// </summary>
        /// <param name="projectID">Project identifier</param>
        /// <returns>PCB BOM, which contains a list of PCB component states, where each state contains a human-readable name plus associated key-value pair parameters</returns>
        List<Component> GetProjectBom(string projectID);

        /// <summary>
        /// Generates the output specified by id
        /// </summary>
        /// <param name="projectID">Project identifier</param>
        /// <param name="output">output that needs to be generated</param>
        /// <returns>Path to the generated output file</returns>
        string GenerateOutput(string projectID, Output output);

        /// <summary>
        /// Generates the set of outputs in the list specified by outputList
        /// </summary>
        /// <param name="projectId">Project identifier</param>
        /// <param name="outputList">List of the outputs to be generated</param>
        /// <returns>Product output object list</returns>
        List<Output> GenerateOutputs(string projectId, List<Output> outputList);

        /// <summary>
        /// Gets the list of supported outputs of a PCB project, represented by objects of type <code>Output</code>
        /// </summary>
        /// <param name="projectID">Identifier of the PCB project, whose set of outputs is requested</param>
        /// <returns>List of <code>Output</code> objects</returns>
        List<Output> GetOutputs(string projectID);
    }
}
