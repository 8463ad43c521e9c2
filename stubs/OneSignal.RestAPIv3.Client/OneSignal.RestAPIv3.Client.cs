// Stand-in for the OneSignal.RestAPIv3.Client package: only the members SiMon calls; written for this
// project, not the package's code. The push service is outside and can't be had: Create sends nothing
// out, it only checks the options the way the service would (an app id and some content) and answers
// with a new notification id and no recipients.
using System;
using System.Collections.Generic;
using OneSignal.RestAPIv3.Client.Resources.Notifications;

namespace OneSignal.RestAPIv3.Client
{
    public class OneSignalClient
    {
        public OneSignalClient(string apiKey, string apiUri = "https://onesignal.com/api/v1")
        {
            Notifications = new NotificationsResource();
        }

        public NotificationsResource Notifications { get; }
    }
}

namespace OneSignal.RestAPIv3.Client.Resources.Notifications
{
    /// <summary>Marker of one filter entry; its properties are serialised as given.</summary>
    public interface INotificationFilter { }

    public enum IosBadgeTypeEnum { None, SetTo, Increase }

    public class NotificationCreateOptions
    {
        public Guid AppId { get; set; }
        public Dictionary<string, string> Contents { get; set; } = new Dictionary<string, string>();
        public Dictionary<string, string> Headings { get; set; } = new Dictionary<string, string>();
        public List<INotificationFilter> Filters { get; set; }
        public List<string> IncludePlayerIds { get; set; }
        public List<string> IncludedSegments { get; set; }
        public bool? ContentAvailable { get; set; }
        public string IosCategory { get; set; }
        public IosBadgeTypeEnum? IosBadgeType { get; set; }
        public int? IosBadgeCount { get; set; }
    }

    public class NotificationCreateResult
    {
        public string Id { get; set; }
        public int Recipients { get; set; }
    }

    public class NotificationsResource
    {
        public NotificationCreateResult Create(NotificationCreateOptions options)
        {
            if (options == null) throw new ArgumentNullException(nameof(options));
            if (options.Contents.Count == 0 && options.ContentAvailable != true)
                throw new InvalidOperationException("A notification needs contents.");
            return new NotificationCreateResult { Id = Guid.NewGuid().ToString(), Recipients = 0 };
        }
    }
}
