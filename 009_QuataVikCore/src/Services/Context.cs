/*
 * Gives a service call the session and its business-objects server, and pages large lists back to
 * the caller in chunks that are kept between calls in Session.TransferingChunks. GetFirstChunk
 * wraps a list in a Chunks cursor and stores that cursor on the session only while rows remain.
 * GetNextChunk must then be called with the same T until IsLastChunk, which clears the session
 * slot. Disposing the context closes the server connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace QuataVik.Core.Services
{
    public class CallContext<BOSType> : IDisposable where BOSType : BusinessObjectsServerBase
    {
        /// <summary>
        /// The cast throws InvalidCastException if Session.BOS is a different server type; a null
        /// BOS stays null, and Dispose then skips closing it.
        /// </summary>
        public CallContext(Session Session)
        {
            
            mSession = Session;


            mBOS = (BOSType)Session.BOS;
        }

        private Session mSession;
        public Session Session
        {
            get { return mSession; }
        }

        private BOSType mBOS;
        public BOSType BOS
        {
            get { return mBOS; }
        }

        /// <summary>
        /// Example: 250 rows with chunkSize 100 return rows 0-99 here, and the cursor, now at
        /// offset 100, is stored so two GetNextChunk calls can return rows 100-199 and 200-249. An
        /// empty list, or one of at most chunkSize rows, is the last chunk at once, so nothing is
        /// stored. A stored cursor replaces any earlier unfinished one on the same session.
        /// </summary>
        public ChunkedResult<T> GetFirstChunk<T>(List<T> list, int chunkSize = 100)
        {
            Chunks<T> chuncks = new Chunks<T>(list, chunkSize);

            ChunkedResult<T> result =  chuncks.GetChunk(true);

            if (!result.IsLastChunk)
            {
                Session.TransferingChunks = chuncks;
            }

            return result;

        }

        public ChunkedResult<T> GetNextChunk<T>()
        {
            if (Session.TransferingChunks == null) throw new System.ServiceModel.FaultException("Invalid transfered chunks");
            // The as-cast gives null when T differs from the T used in GetFirstChunk, which raises
            // the second fault.
            Chunks<T> chuncks = Session.TransferingChunks as Chunks<T>;
            if (chuncks == null) throw new System.ServiceModel.FaultException("Invalid type of transfered chunks");

            ChunkedResult<T> result = chuncks.GetChunk(false);

            if (result.IsLastChunk)
            {
                Session.TransferingChunks = null;
            }

            return result;
        }

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        private bool disposed = false;
        /// <summary>
        /// The flag turns repeated Dispose calls into no-ops; only the explicit path (disposing
        /// true) touches mBOS, since the finalizer passes false and leaves managed objects alone.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                if (disposing)
                {
                    if (this.mBOS != null)
                    {
                        this.mBOS.CloseConnection();
                    }
                }

                disposed = true;
            }
        }

        ~CallContext()
        {
            this.Dispose(false);
        }
    }

    /// <summary>
    /// The {0} in Name is filled with the type argument's contract name, so each T gets its own
    /// contract name.
    /// </summary>
    [DataContract(Namespace = "http://www.accounting-vendor.example/Accountant/6.0", Name = "ChunkedResultOf{0}")]
    public class ChunkedResult<T>
    {
        [DataMember(Order = 1, IsRequired = true)]
        public int Total { get; set; }

        [DataMember(Order = 2, IsRequired = true)]
        public int Offset { get; set; }

        [DataMember(Order = 3, IsRequired = true)]
        public List<T> Rows { get; set; }

        /// <summary>
        /// Not a DataMember, so it is not serialized and the receiving side must work it out the
        /// same way; a null Rows counts as not last. Example: Offset 200 plus 50 rows equals Total
        /// 250, so that chunk is the end.
        /// </summary>
        public bool IsLastChunk
        {
            get
            {
                if (this.Rows == null) return false;
                return this.Offset + this.Rows.Count == this.Total;
            }
        }

    }

    public class Chunks<T>
    {
        private List<T> rows;
        private int chunkSize;
        private int offset;


        public Chunks(List<T> rows, int chunkSize = 100)
        {
            this.rows = rows;
            this.chunkSize = chunkSize;
            offset = 0;

        }

        public ChunkedResult<T> GetChunk(bool firstChunk)
        {
            // The first chunk skips the check, so an empty list still yields one chunk with no
            // rows.
            if (!firstChunk && AllChunksCreated()) throw new InvalidOperationException("All chunks created");

            ChunkedResult<T> result = new ChunkedResult<T>
            {
                Total = rows.Count,
                Offset = offset,
                Rows = new List<T>()
            };

            int count = chunkSize;

            // With a chunkSize of zero or less no row is taken and offset never advances.
            while (count-- > 0 && offset < rows.Count)
            {
                result.Rows.Add(rows[offset]);
                offset++;

            }

            return result;
        }

        public bool AllChunksCreated()
        {
            return offset >= rows.Count;
        }
    }
}
