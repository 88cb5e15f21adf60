using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using Ixdalin.Omneo.FirmwareUploadTool.Upload.Properties;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Class for managing device models.
    /// </summary>
    public class DeviceModelAdministration
    {
        /// <summary>
        /// Dictionary for ids of module models belonging to a device model name
        /// </summary>
        private Dictionary<string /*model name*/, IList<ulong> /*module ids*/> m_modelIdsByName;

        /// <summary>
        /// Dictionary for model name for a module id
        /// </summary>
        private Dictionary<ulong /*model id*/, string /*model name*/> m_modelNamesById;

        /// <summary>
        /// Dictionary for leading model id for a model name
        /// </summary>
        private Dictionary<string /*model name*/, ulong /*model id*/> m_leadingModelIds;

        /// <summary>
        /// Object for locking
        /// </summary>
        private object m_locker;

        /// <summary>
        /// Creates a new DeviceModelAdministration object.
        /// </summary>
        public DeviceModelAdministration()
        {
            // All three maps are written and read only under this lock; callers on several threads
            // share one instance.
            m_locker = new object();
            m_modelIdsByName = new Dictionary<string /*model name*/, IList<ulong> /*model ids*/>();
            m_modelNamesById = new Dictionary<ulong /*model id*/, string /*model name*/>();
            m_leadingModelIds = new Dictionary<string /*model name*/, ulong /*leading model id*/>();
        }

        /// <summary>
        /// Adds a device model to the administration. Switch model names and IDs can also be
        /// added with this function.
        /// </summary>
        /// <param name="modelName">Device model name.</param>
        /// <param name="leadingModelId">model ID of leading module. For switch models: model ID of
        ///  leading switch model. For modular switches this is the model ID of the first module of the switch.</param>
        /// <param name="modelIds">Attention: May include the leding model ID. All module/(model) IDs of the combined/switch model.
        /// E.g. SW 306 = leading module: 4212, all module: 4212, 4213, 4214</param>
        /// <param name="fileVersion">Version of the update file.</param>
        /// <returns>true if the device model was added successfully, false otherwise
        ///         False will be returned for example if
        ///             - the combination of names and ids is already stored
        ///             - there is no model name or there are no modules given
        ///             - the leading module ID is contained in the list of other modules IDs</returns>
        public bool AddDeviceModel(string modelName, ulong leadingModelId, ReadOnlyCollection<ulong> modelIds, short fileVersion)
        {
            bool ret = true;

            //only add the software update if all input is valid
            if ((null != m_modelNamesById) && (null != m_modelIdsByName) && (null != m_leadingModelIds) && (false == String.IsNullOrEmpty(modelName)))
            {
                // Only the three maps are guarded; modelIds itself is not copied and is stored by
                // reference further down.
                lock (m_locker)
                {
                    // support for device model names for firmware 3.0
                    if (fileVersion > 2)
                    {
                        // delete "Model '<HardwareID>'" entries
                        // if new device model names are added
                        foreach (ulong moduleId in modelIds)
                        {
                            // A placeholder "Model ..." entry is dropped only when it is a
                            // single-module entry with its own leading id, so a real multi-module
                            // model that happens to use that prefix survives.
                            if (m_modelNamesById.ContainsKey(moduleId) &&
                                m_modelNamesById[moduleId].StartsWith("Model ", StringComparison.OrdinalIgnoreCase) &&
                                m_modelIdsByName[m_modelNamesById[moduleId]].Count == 1 &&
                                m_leadingModelIds.ContainsKey(m_modelNamesById[moduleId]))
                            {
                                string key = m_modelNamesById[moduleId];
                                // All three maps are cleared for the key so the name-to-id and
                                // id-to-name maps stay in step before the real model is added.
                                m_modelNamesById.Remove(moduleId);
                                m_modelIdsByName.Remove(key);
                                m_leadingModelIds.Remove(key);
                            }
                        }
                    }

                    // A brand new model needs its name unknown in both name maps and its leading
                    // id unused; otherwise it is either a repeat of a stored model or a clash.
                    if (false == m_leadingModelIds.ContainsKey(modelName) && false == m_modelNamesById.ContainsKey(leadingModelId) && false == m_modelIdsByName.ContainsKey(modelName))
                    {
                        //just to be sure: all other modules must not be in the dictionary
                        foreach (ulong moduleId in modelIds)
                        {
                            // The leading id is skipped here because modelIds may list it as well;
                            // it was already checked to be free above.
                            if ((moduleId != leadingModelId) && m_modelNamesById.ContainsKey(moduleId))
                            {
                                ret = false;
                            }
                        }
                        if (ret)
                        {
                            // The leading id is stored separately, so it need not appear in
                            // modelIds; if modelIds does include it, it is also mapped to the name
                            // below.
                            m_leadingModelIds.Add(modelName, leadingModelId);
                            m_modelIdsByName.Add(modelName, modelIds);
                            foreach (ulong moduleId in modelIds)
                            {
                                // Duplicate ids in modelIds would make Add throw here, since the
                                // check above only looks at ids already stored.
                                m_modelNamesById.Add(moduleId, modelName);
                            }
                        }
                    }
                    else if (m_leadingModelIds.ContainsKey(modelName) && m_modelIdsByName.ContainsKey(modelName))
                    {
                        //the combination of the arguments modelName and modelIds has already been stored. we have to check, if this is really the case
                        if (modelIds.Count == m_modelIdsByName[modelName].Count)
                        {
                            // Same count and every id mapping back to this name means the call
                            // repeats an earlier one, which counts as success without changing
                            // anything.
                            foreach (ulong modelId in modelIds)
                            {
                                if ((m_modelNamesById.ContainsKey(modelId) == false) || (false == m_modelNamesById[modelId].Equals(modelName)))
                                {
                                    ret = false;
                                    break;
                                }
                            }
                        }
                        else
                        {
                            ret = false;
                        }
                    }
                    else
                    {
                        // The name is free but the leading id already belongs to another model, or
                        // the name is only half stored, so nothing is added.
                        ret = false;
                    }
                }
            }
            else
            {
                ret = false;
            }
            return ret;
        }

        /// <summary>
        /// Returns the main module ID for a given device model name
        /// </summary>
        /// <param name="modelName">Device model name</param>
        /// <returns>the module ID of the main/leading module for that device model
        ///          or zero, if the device model name is unknown</returns>
        public ulong GetLeadingModelIdByName(string modelName)
        {
            ulong ret = 0;
            if ((null != this.m_leadingModelIds) && (false == String.IsNullOrEmpty(modelName)))
            {
                lock (m_locker)
                {
                    if (this.m_leadingModelIds.ContainsKey(modelName))
                    {
                        // The explicit leading id wins; the first listed module is only a fallback
                        // when a name has ids but no leading entry.
                        ret = this.m_leadingModelIds[modelName];
                    }
                    else if (this.m_modelIdsByName.ContainsKey(modelName) && (null != this.m_modelIdsByName[modelName] && this.m_modelIdsByName[modelName].Count > 0))
                    {
                        ret = this.m_modelIdsByName[modelName][0];
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Returns model name for a given module id
        /// </summary>
        /// <param name="modelId">Module id to check</param>
        /// <returns>model name or "Model '&lt;xy&gt;'" if module id is unknown</returns>
        public string GetModelNameById(ulong modelId)
        {
            // The placeholder name is built first so that it serves both as the return value and
            // as the key for a new virtual entry.
            string ret = string.Format(CultureInfo.CurrentCulture, Resources.Model, modelId);
            if (null != m_modelNamesById)
            {
                lock (m_locker)
                {
                    if (m_modelNamesById.ContainsKey(modelId))
                    {
                        ret = m_modelNamesById[modelId];
                    }
                    else
                    {
                        // register a virtual model for the unknown module id
                        List<ulong> modules = new List<ulong>();
                        modules.Add(modelId);
                        // Unknown ids are registered as single-module models, so this getter
                        // changes state and ContainsModelId returns true for the id afterwards.
                        m_modelNamesById.Add(modelId, ret);
                        // Adding the placeholder under the name throws if that name is already
                        // stored with another id; AddDeviceModel with fileVersion above 2 later
                        // removes such placeholders.
                        m_modelIdsByName.Add(ret, modules);
                        m_leadingModelIds.Add(ret, modelId);
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Returns all module IDs of a device model
        /// </summary>
        /// <param name="modelName">Device model name</param>
        /// <returns>array of module IDs; the first entry is the leading module</returns>
        public ulong[] GetModelIdsByName(string modelName)
        {
            ulong[] ret = null;
            if (null != m_modelIdsByName)
            {
                lock (m_locker)
                {
                    if (m_modelIdsByName.ContainsKey(modelName) && (null != m_modelIdsByName[modelName]))
                    {
                        var modules = new List<ulong>();
                        // The leading id goes first even when it is not in the stored id list, and
                        // the loop below skips it so it is not listed twice. Nested locking is
                        // fine since Monitor is re-entrant.
                        modules.Add(GetLeadingModelIdByName(modelName));  // !!! first entry belongs to leading module !!!

                        foreach (var id in m_modelIdsByName[modelName])
                        {
                            if (false == modules.Contains(id))
                            {
                                modules.Add(id);
                            }
                        }
                        ret = modules.ToArray();
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Clears the device model list
        /// </summary>
        public void Clear()
        {
            // m_leadingModelIds is not part of this null check; the constructor always creates all
            // three maps.
            if (null != m_modelNamesById && (null != m_modelIdsByName))
            {
                lock (m_locker)
                {
                    m_modelIdsByName.Clear();
                    m_modelNamesById.Clear();
                    m_leadingModelIds.Clear();
                }
            }
        }

        /// <summary>
        /// Checks if a device is member of the device models administration
        /// </summary>
        /// <param name="modelId">Module ID</param>
        /// <returns>true if module ID is allowed, false otherwise</returns>
        public bool ContainsModelId(ulong modelId)
        {
            bool ret = false;
            if (null != m_modelNamesById)
            {
                lock (m_locker)
                {
                    ret = m_modelNamesById.ContainsKey(modelId);
                }
            }
            return ret;
        }
    }
} // namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
