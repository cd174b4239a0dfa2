/*
 * Lists the backup archives in a Dropbox account's root folder (the empty path) using the access
 * token given at construction. FillData blocks on each SDK call and keeps only files whose names
 * end with the backup extension. It follows the listing cursor page by page while the server
 * reports more entries. Each kept file becomes a DataRow whose property names match the three
 * columns declared in the constructor.
 */
using QuataVik.Core;
using Dropbox.Api;
using Dropbox.Api.Files;
using System;
using System.Threading.Tasks;

public class DropBoxFilesDataProvider : DataProviderBase<DropBoxFilesDataProvider.DataRow, BusinessObjectsServerBase>
{
  private string mAccessToken;

  public DropBoxFilesDataProvider(BusinessObjectsServerBase bos, string AccessToken)
    : base(bos)
  {
    this.mAccessToken = AccessToken;
    this.Columns.Add("Name", Resources.Name);
    this.Columns.Add("Size", Resources.CompressedSize).Format = DecimalExtension.GetCurrencyFormat(16, 0);
    this.Columns.Add("ModifiedDate", Resources.ModifiedDate).Format = "dd/MM/yy HH:mm:ss";
  }

  public override bool IsSSQLBased
  {
    get
    {
      return false;
    }
  }

  protected override void FillData(RowProcessedCallback callback, ref byte[] TS)
  {
    using (DropboxClient dropboxClient = new DropboxClient(this.mAccessToken))
    {
      Task<ListFolderResult> folderAsync = dropboxClient.Files.ListFolderAsync("", false, false, false, false, true, null, null, null);
      // Wait blocks this thread; a failed call surfaces as an AggregateException.
      folderAsync.Wait();
      foreach (Metadata entry in folderAsync.Result.Entries)
      {
        if (entry.IsFile && entry.Name.EndsWith(CommonConstants.BackupsExtension()))
          this.Rows.Add(new DropBoxFilesDataProvider.DataRow(entry.AsFile));
      }
      while (folderAsync.Result.HasMore)
      {
        // Reading Result on the new task blocks until the next page arrives.
        folderAsync = dropboxClient.Files.ListFolderContinueAsync(folderAsync.Result.Cursor);
        foreach (Metadata entry in folderAsync.Result.Entries)
        {
          if (entry.IsFile && entry.Name.EndsWith(CommonConstants.BackupsExtension()))
            this.Rows.Add(new DropBoxFilesDataProvider.DataRow(entry.AsFile));
        }
      }
    }
  }

  public class DataRow
  {
    public DataRow(FileMetadata FileMetadata)
    {
      this.Name = FileMetadata.Name;
      this.Size = Convert.ToInt32(FileMetadata.Size);
      // ToLocalTime treats a value of unspecified kind as UTC, so the shown date is in the
      // machine's time zone.
      this.ModifiedDate = FileMetadata.ServerModified.ToLocalTime();
    }

    public string Name { get; set; }

    public int Size { get; set; }

    public DateTime ModifiedDate { get; set; }
  }
}
