// Stand-in for the helper library's notification list: notices the host raises (updates, plugin errors,
// scheduler actions), read/unread state, and an event for each new one. No remote feed is fetched.
using System;
using System.Collections.Generic;
using System.Linq;

namespace HomeSeerUtil.NotificationManager
{
    /// <summary>Kinds of notice; the numbers are the kinds of the notification trigger.</summary>
    public enum NotificationCategory
    {
        Update = 1,
        PluginErrors = 2,
        Scheduler = 3,
        News = 4,
        Promo = 5
    }

    public class NotificationLocal
    {
        public string Guid { get; set; } = System.Guid.NewGuid().ToString();
        public NotificationCategory Category { get; set; }
        public string Title { get; set; } = "";
        public string Message { get; set; } = "";
        public DateTime Time { get; set; } = DateTime.Now;
        public bool Read { get; set; }
    }

    public class NotificationManager
    {
        private readonly List<NotificationLocal> items = new List<NotificationLocal>();
        private readonly object gate = new object();

        /// <summary>host: the application the notices belong to.</summary>
        public NotificationManager(object host) { }

        /// <summary>Raised for each notice added; the sender is the NotificationLocal.</summary>
        public event EventHandler NewNotification;

        /// <summary>Whether the notification page lists read notices too.</summary>
        public bool ShowingRead { get; set; }

        /// <summary>Adds a notice; without allowDuplicate an unread notice of the same kind, title and text is not repeated.</summary>
        public void AddNotification(NotificationCategory category, string title, string message, bool allowDuplicate)
        {
            NotificationLocal n;
            lock (gate)
            {
                if (!allowDuplicate && items.Any(x => !x.Read && x.Category == category && x.Title == title && x.Message == message)) return;
                n = new NotificationLocal { Category = category, Title = title ?? "", Message = message ?? "" };
                items.Add(n);
            }
            NewNotification?.Invoke(n, EventArgs.Empty);
        }

        /// <summary>The notices to list, newest first (read ones only while ShowingRead).</summary>
        public List<NotificationLocal> Notifications()
        {
            lock (gate) return items.Where(x => ShowingRead || !x.Read).OrderByDescending(x => x.Time).ToList();
        }

        public int NumUnread(bool hidePromo, bool hideNews)
        {
            lock (gate)
                return items.Count(x => !x.Read && !(hidePromo && x.Category == NotificationCategory.Promo) && !(hideNews && x.Category == NotificationCategory.News));
        }

        public void MarkRead(string guid)
        {
            lock (gate) foreach (var n in items.Where(x => x.Guid == guid)) n.Read = true;
        }

        public void MarkAllRead()
        {
            lock (gate) foreach (var n in items) n.Read = true;
        }

        /// <summary>Removes the notices marked read.</summary>
        public void DeleteMarked()
        {
            lock (gate) items.RemoveAll(x => x.Read);
        }

        /// <summary>Drops read notices older than a week; news and promotions come from no feed here.</summary>
        public void RefreshNotifications(bool force_update)
        {
            lock (gate) items.RemoveAll(x => x.Read && x.Time < DateTime.Now.AddDays(-7));
        }
    }
}
