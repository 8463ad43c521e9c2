/*
 * Saves host data through the shared save pipeline, but sends only the data configurations queued
 * for creation. It can also read back the stored configuration afterwards to make a backup.
 * SaveDataKonfigs hands the cache's pending creations to the base class and empties that queue
 * only after a successful save. When the arguments ask for it, AfterSaveSelection runs
 * RequestCurrentConfiguration, which waits on the websocket for the host's answer, loads it into a
 * new cache and passes that cache to the automatic export. Failures in pushing single values or in
 * making the backup are logged, not thrown.
 */
using Newtonsoft.Json.Linq;
using SiMon_Classes;
using SiMon_Common.Interfaces;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.Services;
using RenreNo.WPF.Interfaces;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace RenreNo.WPF.Services
{
    public class DevOpsSaveDataService : SaveHostDataService
    {
        /// <summary>
        /// This is the same cache object passed to the base constructor; SaveDataKonfigs reads and
        /// clears its DataKonfigsToCreate queue.
        /// </summary>
        private readonly DevOpsCache _Cache;
        private readonly IDevOpsWebsocketSender _WebsocketSender;
        private readonly IDataKonfigPushService _DataKonfigPushService;
        private readonly IAutomaticExportService _AutomaticExportService;

        public DevOpsSaveDataService(DevOpsCache cache, IDevOpsWebsocketHandler websocketHandler, ILogger logger, IDataKonfigPushService dataKonfigPushService, IAutomaticExportService automaticExportService, IDataKonfigNameService dataKonfigNameService) : base(cache, websocketHandler.Sender, logger)
        {
            ArgumentNullException.ThrowIfNull(websocketHandler, nameof(websocketHandler));
            if (websocketHandler.Sender is null)
                throw new ArgumentException(nameof(websocketHandler.Sender));
            _Cache = cache;
            _DataKonfigPushService = dataKonfigPushService;
            _AutomaticExportService = automaticExportService;
            _WebsocketSender = websocketHandler.Sender;
        }

        /// <summary>
        /// Sends one value for a data configuration. Any exception is logged and swallowed, so the
        /// caller gets no sign that the push failed.
        /// </summary>
        public void PushDataKonfigValue(clsDataKonfig dataKonfig, object value)
        {
            try
            {
                _DataKonfigPushService.PushDataKonfigValue(dataKonfig, value);
            }
            catch (Exception e)
            {
                _Logger.LogError(e);
            }
        }

        protected override async Task<bool> SaveDataKonfigs(SaveHostDataArguments args)
        {
            List<clsDataKonfig> datakonfigsToCreate = _Cache.DataKonfigsToCreate.Select(x => x.Value).ToList();
            bool success = await base.SaveSpecificListOfDataKonfigs(datakonfigsToCreate, args);
            if (success)
            {
                // The queue is cleared only on success, so after a failed save the same entries
                // are still there to be saved again.
                _Cache.DataKonfigsToCreate.Clear();
            }
            return success;
        }

        protected override async Task AfterSaveSelection(SaveHostDataArguments args)
        {
            if (!args.RequestStoredConfigAfterwards)
                return;
            await RequestCurrentConfiguration(args);
        }

        protected async Task<bool> RequestCurrentConfiguration(SaveHostDataArguments args)
        {
            IProgress<string>? progress = args.Progress;
            // Without a caller token, the code takes a token from a new source that nothing else
            // holds, so nothing can cancel this request.
            var token = args.Token ?? new CancellationTokenSource().Token;
            int waitingInterval = args.WaitingIntervalForConfigRequest;

            progress?.Report("Requesting currently saved configuration");
            bool result = false;
            JObject? answerData = null;
            // The sender waits for the answer, so it runs on a worker thread. The lambda captures
            // answerData through the out parameter, and the code reads it only after the await.
            result = await Task.Run(() => _WebsocketSender.SendInitRequestToUpdateConfigAndWaitForAnswer(token, out answerData, waitingInterval, progress), token);
            progress?.Report("Requesting currently saved configuration finished");

            progress?.Report("Trying to create backup");
            try
            {
                if (!(answerData is null))
                {
                    // A separate cache keeps the backup data apart from _Cache, so the export sees
                    // exactly what the host reported.
                    DevOpsCache exportCache = new(_Cache.Identifier, _Logger);
                    clsCacheBase.FillCacheFromWebsocket(exportCache, answerData);
                    await _AutomaticExportService.StartFullExportAfterTransfer(exportCache);
                }
            }
            catch (Exception ex)
            {
                _Logger.LogError(ex);
            }
            finally
            {
                progress?.Report("Backup created");
            }

            // The result reflects only the configuration request; a failed backup does not change
            // it.
            return result;
        }
    }
}
