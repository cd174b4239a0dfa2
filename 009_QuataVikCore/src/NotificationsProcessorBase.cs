/*
 * Holds the settings for b2b notification checks and hands their credentials to the b2b client
 * through IAuthenticate. LoadParams only resets every setting to a default: actor id -1, empty
 * name and credentials, interval 180 and zero previous days. CheckB2B and IsNotificationsEnabled
 * are virtual, and here they return null and true. StartDate turns NotificationsCheckPreviousDays
 * into the first day to check. ShowMessageEventArgs carries a message and a title for an event.
 */
using QuataVik.b2b;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace QuataVik.Core
{
  public class NotificationsProcessorBase : IAuthenticate
  {
    protected Int16 UserId;
    protected IB2BClientFactory B2BClientFactory;

    public NotificationsProcessorBase(Int16 UserId, IB2BClientFactory ClientFactory)
    {
      this.UserId = UserId;
      this.B2BClientFactory = ClientFactory;
    }

    public Int32 B2BActorId { get; set; }
    public String B2BActorName { get; set; }
    public Int32 NotificationsCheckInterval { get; set; }
    public Int32 NotificationsCheckPreviousDays { get; set; }
    public String B2BNotificationsUser { get; set; }
    public String B2BNotificationsPassword { get; set; }

    /// <summary>
    /// What TryImportExchangeRates returns: Err (-1) with the message set, None (0) when nothing was
    /// imported, Completed (2) when national bank rates were inserted, NewRatesFound (3) when a b2b
    /// rate was. 1, a stored rate that differs from its source, has no name of its own.
    /// </summary>
    public enum ImportExchangeRatesResults : short
    {
      Err = -1,
      None = 0,
      Completed = 2,
      NewRatesFound = 3
    }

    public Boolean IsCheckedServerDate { get; set; }
    public Boolean IsCheckedUpdateVersion { get; set; }

    public virtual void LoadParams(SqlConnection connection)
    {
      // The base ignores the connection and only writes these defaults, so until an override sets
      // them the actor id stays -1 and the credentials stay empty.
      B2BActorId = -1;
      B2BActorName = String.Empty;
      B2BNotificationsUser = String.Empty;
      B2BNotificationsPassword = String.Empty;
      NotificationsCheckInterval = 180;
      NotificationsCheckPreviousDays = 0;
    }

    public class b2bPurchaseOrder
    {
      public Guid Id { get; set; }
      public Int32 CustomerActorId { get; set; }
      public String CustomerName { get; set; }
      public String Customer { get; set; }
      public Int32 CustomerId { get; set; }
      public PurchaseOrderState State { get; set; }
      public Boolean ExistsOrder
      {
        get
        {
          // An order counts as existing only when SalesOrderISN holds a value.
          return SalesOrderISN.HasValue;
        }
      }
      public Guid? SalesOrderISN { get; set; }
      public Boolean Notified { get; set; }
      public Int32 Order { get; set; }
      public DateTime PopulateDate { get; set; }
    }

    public class b2bCheckResult
    {
      public Boolean IsFirstCall { get; set; }
      public List<b2bPurchaseOrder> RowsAdded { get; set; }
    }

    public virtual b2bCheckResult CheckB2B(SqlConnection connection)
    {
      // Callers must cope with a null result whenever a subclass does not override this.
      return null;
    }
    public DateTime StartDate()
    {
      // Midnight today minus NotificationsCheckPreviousDays days; with 3 it is three days ago at
      // 00:00, and with 0 it is today at 00:00.
      return DateTime.Today.AddDays(0 - NotificationsCheckPreviousDays);
    }
    public void Authenticate(ref string UserName, ref string Password)
    {
      // Overwrites whatever the caller passed in with the configured notification user and
      // password.
      UserName = B2BNotificationsUser;
      Password = B2BNotificationsPassword;
    }

    public virtual Boolean IsNotificationsEnabled()
    {
      return true;
    }

  }

  public class ShowMessageEventArgs : EventArgs
  {
    public String Message { get; set; }
    public String Title { get; set; }
    public ShowMessageEventArgs()
    {
      // Empty strings rather than null, so handlers can read both values without checking.
      Message = "";
      Title = "";
    }
  }

}
