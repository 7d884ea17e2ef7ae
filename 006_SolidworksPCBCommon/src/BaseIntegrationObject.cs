/*
 * Holds the vault-side identity of one integrated item: path, id, folder id, version and revision.
 * It also holds three open dictionaries for context flags, vault properties and design properties.
 * Rule evaluation reaches the object through GetFieldValue, which reads any public property of the
 * runtime type by name. Subclasses can replace the rule context and config rules through the
 * virtual getters. UnlinkFromPLM clears the identity, so the item no longer refers to a vault
 * record.
 */
using SolidworksPCBCommon.Rules;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.InteropServices;

namespace SolidworksPCBCommon
{

    [ComVisible(false)]
    public class BaseIntegrationObject : IFieldValueGetter
    {
        protected string _plmPath;
        protected string _plmId;
        protected string _plmFolderId;
        protected string _plmVersion;
        protected string _plmRevision;

        /// <summary>
        /// Virtual, so a subclass can compute the path. UnlinkFromPLM assigns through this
        /// property, so an overriding setter runs there too.
        /// </summary>
        public virtual string PlmPath
        {
            get
            {
                return this._plmPath;
            }
            set
            {
                this._plmPath = value;
            }
        }

        public string PlmId
        {
            get
            {
                return _plmId;
            }
            set
            {
                _plmId = value;
            }
        }

        public string PlmFolderId
        {
            get
            {
                return _plmFolderId;
            }
            set
            {
                _plmFolderId = value;
            }
        }

        public virtual string PlmVersion
        {
            get
            {
                return _plmVersion;
            }
            set
            {
                _plmVersion = value;
            }
        }

        public string PlmRevision
        {
            get
            {
                return _plmRevision;
            }
            set
            {
                _plmRevision = value;
            }
        }

        /// <summary>
        /// There is one instance per object, and GetRuleContext returns it as-is, so entries a
        /// caller adds change this object's state.
        /// </summary>
        protected Dictionary<string, object> ruleContext = new Dictionary<string, object>();

        protected ObjectConfigRules configRules = new ObjectConfigRules();

        public Dictionary<string, object> IntegrationContext = new Dictionary<string, object>();
        public Dictionary<string, string> PlmProperties = new Dictionary<string, string>();
        public Dictionary<string, string> CadProperties = new Dictionary<string, string>();

        public bool GetIntegrationContextFlag(string flagName)
        {
            // A missing key gives false. A present value that is not a boxed bool, including null,
            // makes the cast throw.
            return IntegrationContext.ContainsKey(flagName) && (bool)IntegrationContext[flagName];
        }

        public virtual Dictionary<string, object> GetRuleContext()
        {
            return ruleContext;
        }

        public virtual ObjectConfigRules GetConfigRules()
        {
            return configRules;
        }

        public virtual object GetFieldValue(string context, string field)
        {
            object result = null;
            // The context argument is not used. The field is matched case-insensitively against
            // public instance properties of the runtime type, so "plmid" reads PlmId and subclass
            // properties are reachable too. No match yields null.
            PropertyInfo info = this.GetType().GetProperty(field, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            if (info != null)
            {
                result = info.GetValue(this);
            }
            return result;
        }

        /// <summary>
        /// Version and revision are left as they are; only the id, folder id and path are cleared.
        /// </summary>
        public void UnlinkFromPLM()
        {
            PlmId = null;
            PlmFolderId = null;
            PlmPath = null;
        }
    }
}
