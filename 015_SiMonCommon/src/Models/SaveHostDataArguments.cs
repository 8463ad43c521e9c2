namespace SiMon_Common.Models;

/// <summary>
/// Options of a save to the host: cancellation, waiting intervals in seconds, progress text, and
/// whether the stored configuration is requested afterwards.
/// </summary>
public class SaveHostDataArguments
{
    public SaveHostDataArguments()
    {
    }

    public SaveHostDataArguments(CancellationToken? token, int waitingIntervalForSaveRequests, IProgress<string>? progress,
        bool requestStoredConfigAfterwards = false, int waitingIntervalForConfigRequest = 60)
    {
        Token = token;
        WaitingIntervalForSaveRequests = waitingIntervalForSaveRequests;
        Progress = progress;
        RequestStoredConfigAfterwards = requestStoredConfigAfterwards;
        WaitingIntervalForConfigRequest = waitingIntervalForConfigRequest;
    }

    public CancellationToken? Token { get; set; }

    public int WaitingIntervalForSaveRequests { get; set; } = 10;

    public int WaitingIntervalForConfigRequest { get; set; } = 60;

    public IProgress<string>? Progress { get; set; }

    public bool RequestStoredConfigAfterwards { get; set; }

    public bool SkipVersionCheck { get; set; }

    public bool PingAfterSave { get; set; }

    public bool PurgeOnFirstSave { get; set; }
}
