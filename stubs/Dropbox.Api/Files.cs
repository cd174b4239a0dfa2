// Stand-in for Dropbox.Api.Files and Dropbox.Api.FileProperties: the file calls of the Dropbox
// client and their arguments and results. Each call fails, as there is no connection.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace Dropbox.Api.FileProperties
{
    public class TemplateFilterBase { }
}

namespace Dropbox.Api.Files
{
    public class FilesRoutes
    {
        internal FilesRoutes() { }

        /// <summary>
        /// The Dropbox SDK's upload also takes a write mode, autorename and other options; this
        /// stub takes only the path and the body, never reads the body, and returns a task that
        /// fails.
        /// </summary>
        public Task<FileMetadata> UploadAsync(string path, Stream body = null)
        {
            return DropboxClient.Call<FileMetadata>();
        }

        public Task<UploadSessionStartResult> UploadSessionStartAsync(bool close = false, Stream body = null)
        {
            return DropboxClient.Call<UploadSessionStartResult>();
        }

        public Task UploadSessionAppendV2Async(UploadSessionCursor cursor, bool close = false, Stream body = null)
        {
            return DropboxClient.Call<object>();
        }

        public Task<FileMetadata> UploadSessionFinishAsync(UploadSessionCursor cursor, CommitInfo commit, Stream body = null)
        {
            return DropboxClient.Call<FileMetadata>();
        }

        /// <summary>
        /// The SDK's GetMetadataAsync also takes flags for media info, deleted entries and shared
        /// members; this stub takes only the path and never reads it.
        /// </summary>
        public Task<Metadata> GetMetadataAsync(string path)
        {
            return DropboxClient.Call<Metadata>();
        }

        public Task<DownloadResponse> DownloadAsync(string path)
        {
            return DropboxClient.Call<DownloadResponse>();
        }

        public Task<ListFolderResult> ListFolderAsync(string path, bool recursive, bool includeMediaInfo, bool includeDeleted,
            bool includeHasExplicitSharedMembers, bool includeMountedFolders, uint? limit, SharedLink sharedLink,
            FileProperties.TemplateFilterBase includePropertyGroups)
        {
            return DropboxClient.Call<ListFolderResult>();
        }

        public Task<ListFolderResult> ListFolderContinueAsync(string cursor)
        {
            return DropboxClient.Call<ListFolderResult>();
        }
    }

    public class SharedLink { }

    public class CommitInfo
    {
        public CommitInfo(string path)
        {
            Path = path;
        }

        public string Path { get; }
    }

    public class UploadSessionCursor
    {
        public UploadSessionCursor(string sessionId, ulong offset)
        {
            SessionId = sessionId;
            Offset = offset;
        }

        public string SessionId { get; }
        public ulong Offset { get; }
    }

    public class UploadSessionStartResult
    {
        public string SessionId { get; set; }
    }

    public class Metadata
    {
        public string Name { get; set; }

        public bool IsFile
        {
            get { return this is FileMetadata; }
        }

        public FileMetadata AsFile
        {
            get { return this as FileMetadata; }
        }
    }

    public class FileMetadata : Metadata
    {
        public ulong Size { get; set; }
        public DateTime ServerModified { get; set; }
    }

    public class ListFolderResult
    {
        public IList<Metadata> Entries { get; set; }
        public string Cursor { get; set; }
        public bool HasMore { get; set; }
    }

    /// <summary>A downloaded file: its metadata and its content.</summary>
    public class DownloadResponse : IDisposable
    {
        private readonly Stream _content;

        internal DownloadResponse(FileMetadata response, Stream content)
        {
            Response = response;
            _content = content;
        }

        public FileMetadata Response { get; }

        public Task<Stream> GetContentAsStreamAsync()
        {
            return Task.FromResult(_content);
        }

        public void Dispose()
        {
            _content.Dispose();
        }
    }
}
