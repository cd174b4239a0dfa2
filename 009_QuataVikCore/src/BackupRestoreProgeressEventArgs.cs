/*
 * Carries one progress update: a message text or, on failure, an exception.
 */
using System;

public class BackupRestoreProgeressEventArgs : EventArgs
{
  public string Message { get; set; }

  public bool Zip { get; set; }

  public short Percent { get; set; }

  public Exception Exception { get; set; }
}
