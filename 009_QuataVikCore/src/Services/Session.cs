/*
 * Holds per-client login sessions and hands out CallContext objects for them. Session captures
 * user name, password, database and culture, falling back to application settings for blank
 * values, while the server name always comes from settings. SessionsManager keeps sessions in a
 * ConcurrentDictionary keyed by a new Guid: the credentials overload authenticates a fresh BOS and
 * registers it, the id-and-sequence overload demands the exact next sequence number, and the
 * id-only overload just refreshes the access time. Every entry point first purges sessions idle
 * longer than sessionLifetime, and subclasses supply CreateBOS and InitializeCore.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;

namespace QuataVik.Core.Services
{
    public class Session
    {
        public object TransferingChunks { get; set; }
        

        #region Properties

        private Guid mSessionId;
        public Guid SessionId
        {
            get
            {
                return mSessionId;
            }
        }

        private String mUserName;
        public String UserName
        {
            get
            {
                return mUserName;
            }
        }

        private String mPassword;
        public String Password
        {
            get
            {
                return mPassword;
            }
        }

        private String mDbName;
        public String DbName
        {
            get
            {
                return mDbName;
            }
        }

        private String mCulture;
        public String Culture
        {
            get
            {
                return mCulture;
            }
        }

        private String mServerName;
        public String ServerName
        {
            get
            {
                return mServerName;
            }
        }

        /// <summary>
        /// Set to 1 at login and raised by one on each sequenced call, so the client must send 1,
        /// then 2, and so on.
        /// </summary>
        public Int32 SequenceNum { get; set; }


        public BusinessObjectsServerBase BOS { get; set; }

        public DateTime LastAccessTime { get; set; }
        #endregion

        public Session(String userName, String password, String dbName, String Culture)
        {
            this.mSessionId = Guid.NewGuid();

            this.mUserName = userName;
            this.mPassword = password;
            // The password is replaced only when the user name is blank; a given user name with a
            // blank password keeps the blank password.
            if (String.IsNullOrWhiteSpace(this.mUserName))
            {
                this.mUserName = ConfigurationManager.AppSettings["UserName"];
                this.mPassword = ConfigurationManager.AppSettings["Password"];
            }


            this.mDbName = dbName;
            if (String.IsNullOrWhiteSpace(this.mDbName))
            {
                this.mDbName = ConfigurationManager.AppSettings["DBName"];
            }

            this.mCulture = Culture;
            if (String.IsNullOrWhiteSpace(this.mCulture))
            {
                this.mCulture = ConfigurationManager.AppSettings["Culture"];
            }

            // No parameter supplies the server name; it always comes from application settings.
            this.mServerName = ConfigurationManager.AppSettings["ServerName"];
         }
    }

    public abstract class SessionsManager<T> where T: BusinessObjectsServerBase
    {
        protected ConcurrentDictionary<Guid, Session> Sessions;

        public SessionsManager()
        {
            this.Sessions = new ConcurrentDictionary<Guid, Session>();
        }

        public CallContext<T> GetCallContext(String userName, String password, String DBName, String Culture)
        {
            RemoveOldSessions();

            var session = new Session(userName, password, DBName, Culture);

            // Runs before CreateBOS so core initialization and thread culture are in place before
            // the server object is built.
            SetCurrentThreadCulture(session.Culture);

            var bos = CreateBOS(session.ServerName);
            // If authentication throws, the session was never added to the dictionary.
            bos.Authenticate(session.ServerName, session.UserName, session.DbName, session.Password, true);
            session.BOS = bos;
            session.SequenceNum = 1;

            session.LastAccessTime = DateTime.Now;

            Sessions.TryAdd(session.SessionId, session);

            return new CallContext<T>(session);
        }

        public CallContext<T> GetCallContext(Guid sessionId, int SequenceNum)
        {
            Session session;
            if (Sessions.TryGetValue(sessionId, out session))
            {
                SetCurrentThreadCulture(session.Culture);
                RemoveOldSessions();
                // A wrong number throws before the counter or access time change, so the client
                // can retry with the right value.
                if (SequenceNum != session.SequenceNum)
                {
                    throw new InvalidOperationException("Sequence number is incorrect");
                }
                session.SequenceNum += 1;
                session.LastAccessTime = DateTime.Now;
            }
            else
            {
                throw new System.UnauthorizedAccessException("Session id is incorrect");
            }

            return new CallContext<T>(session);
        }

        /// <summary>
        /// Performs no sequence check and leaves SequenceNum unchanged.
        /// </summary>
        public CallContext<T> GetCallContext(Guid sessionId)
        {
            Session session;
            if (Sessions.TryGetValue(sessionId, out session))
            {
                SetCurrentThreadCulture(session.Culture);

                RemoveOldSessions();
                session.LastAccessTime = DateTime.Now;
            }
            else
            {
                throw new System.UnauthorizedAccessException("Session id is incorrect");
            }

            return new CallContext<T>(session);
        }

        public void RemoveSession(Guid sessionId)
        {
            // The purge runs first, so removing a session that has just expired throws
            // UnauthorizedAccessException.
            RemoveOldSessions();

            Session session;
            if (!Sessions.TryRemove(sessionId, out session))
            {
                throw new System.UnauthorizedAccessException("Session id is incorrect");
            }

        }

        public abstract T CreateBOS(string ServerName);

        private void SetCurrentThreadCulture(String cultureName)
        {
            // Initialization happens lazily on the first call that sets a culture.
            if (!SettingsHelper.IsCoreInitialized)
            {
                InitializeCore();
            }
            SettingsHelper.SetCurrentThreadCulture(cultureName);
        }

        public abstract void InitializeCore();

        /// <summary>
        /// Ten minutes by default; protected so a subclass can change it.
        /// </summary>
        protected TimeSpan sessionLifetime = new TimeSpan(0, 10, 0);
        public void RemoveOldSessions()
        {
            List<Guid> OldSessions = new List<Guid>();
            foreach (Session session in this.Sessions.Values)
            {
                // Strictly greater: a session last used exactly ten minutes ago stays, one used
                // 601 seconds ago is removed.
                if (DateTime.Now - session.LastAccessTime > sessionLifetime)
                {
                    OldSessions.Add(session.SessionId);
                }
            }
            // Ids are gathered first and removed in a second pass, so the removals never run
            // inside the enumeration of Values.
            if (OldSessions.Count > 0)
            {
                Session session = null;
                foreach (Guid SessionId in OldSessions)
                {
                    this.Sessions.TryRemove(SessionId, out session);
                }
            }
        }
    }
}
