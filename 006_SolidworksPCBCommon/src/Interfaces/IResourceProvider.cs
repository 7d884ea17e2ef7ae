/*
 * Returns strings by resource id or by key, the second form taking format arguments.
 */
namespace SolidworksPCBCommon.Interfaces
{
    public interface IResourceProvider
    {
        string GetString(string resourceId);
        string GetString(string key, params object[] args);
    }
}
