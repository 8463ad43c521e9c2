/*
 * Starts manual runs of a macro or a macro template on the host by writing an encrypted invocation
 * record into a data configuration. The constructor decides once whether this is possible. The
 * configuration named @xNetManualMacroInvoke must exist in the cache, and the host version must be
 * at least 1.0. The public methods check the name and the trigger. PushExecution then serializes
 * the request, including the current user's login name, to JSON. It encrypts that JSON with the
 * cache's AES helper and pushes it through the data configuration push service.
 */
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Threading.Tasks;

namespace RenreNo.WPF.Services
{
    public class ExecuteMacroService : IExecuteMacroService
    {
        private readonly DevOpsCache _Cache;
        private readonly clsUserProfile _Profile;
        private readonly IDataKonfigPushService _DataKonfigPushService;
        private readonly bool _IsSupported;
        /// <summary>
        /// Target configuration for invocation records. It can be null only when support is off,
        /// and in that case PushExecution returns before using it.
        /// </summary>
        private readonly clsDataKonfig? _MacroExecutionDK;
        private const string _MacroExecuteDKSName = "@xNetManualMacroInvoke";

        public ExecuteMacroService(DevOpsCache cache, clsUserProfile profile, IDataKonfigPushService dataKonfigPushService)
        {
            _Cache = cache;
            _Profile = profile;
            _DataKonfigPushService = dataKonfigPushService;
            var hostVersion = cache.GetHostAssemblyVersion();
            // An entry that is found but null also makes the service unsupported.
            if (!cache.NewDKCacheDictionary.TryGetValue(_MacroExecuteDKSName, out _MacroExecutionDK) || _MacroExecutionDK is null)
            {
                _IsSupported = false;
            }
            else if (hostVersion < _RequiredHostVerison)
            {
                _IsSupported = false;
            }
            else
            {
                _IsSupported = true;
            }
        }

        public bool IsSupported => _IsSupported;

        public async Task ExecuteAllMacros(string templateSName, string trigger)
        {
            // A blank name or a null trigger is ignored without error; an empty trigger string is
            // still sent.
            if (string.IsNullOrWhiteSpace(templateSName))
                return;
            if (trigger is null)
                return;
            PushExecution(templateSName, trigger, ManualMacroInvokeType.macrovorlage);
            // The push is synchronous, and the await only fits the async signature. So the task
            // completes once the value has been handed to the push service.
            await Task.CompletedTask;
        }

        public async Task ExecuteAllMacros(clsMacroVorlage template, string trigger)
        {
            await ExecuteAllMacros(template.sName, trigger);
        }

        public async Task ExecuteMacro(string macroSName, string trigger)
        {
            if (string.IsNullOrWhiteSpace(macroSName))
                return;
            if (trigger is null)
                return;
            PushExecution(macroSName, trigger, ManualMacroInvokeType.macro);
            await Task.CompletedTask;
        }

        public async Task ExecuteMacro(clsMacro macro, string trigger)
        {
            await ExecuteMacro(macro.sName, trigger);
        }

        private void PushExecution(string macroname, string trigger, ManualMacroInvokeType type)
        {
            // When the service is unsupported, every call returns here without error; callers can
            // check IsSupported first.
            if (!IsSupported)
                return;
            try
            {
                var invokeData = new clsManualMacroInvoke()
                {
                    MacroSName = macroname,
                    TriggerName = trigger,
                    InvokeType = type,
                    User = _Profile.LoginName,
                };
                var json = JsonConvert.SerializeObject(invokeData);
                var jsonEncrypted = _Cache.xNetAES.Encrypt(json);
                _DataKonfigPushService.PushDataKonfigValue(_MacroExecutionDK, jsonEncrypted);
            }
            catch (Exception ex)
            {
                // Failures in serializing, encrypting or pushing are written to the trace output
                // and not rethrown.
                Trace.TraceError(ex.ToString());
            }
        }

        /// <summary>
        /// Static, so it is initialized before any constructor compares against it.
        /// </summary>
        private static readonly Version _RequiredHostVerison = new Version(1, 0);
    }
}
