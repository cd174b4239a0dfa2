/*
 * Fetches currency exchange rates from a SOAP web service over HTTPS and saves them to the
 * CURREXCHG table. The constructor builds the BasicHttpBinding and endpoint in code, so the
 * endpoint does not come from configuration, and wraps the generated ServiceSoapClient; Open and
 * Close pass straight to it. GetExchangeRates and GetCurrencyList both call GetCurrentRates. On
 * any failure they abort the inner client and throw an ASException. GetExchangeRates returns rows
 * in the RatesOfExchangeRow shape that StoreExchangeRates takes. StoreExchangeRates replaces the
 * stored rates for a date range between BeginTrans and CommitTrans, and ExistsExchangeRates
 * reports whether that range already holds rates.
 */
using QuataVik.Core.GE.RatesGE;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.ServiceModel;
using System.Text;
using QuataVik.Core.Directories;
using QuataVik.Core.GE.Common;
using Exception = System.Exception;

namespace QuataVik.Core.GE
{
	public class NBRatesClient
	{
		/// <summary>
		/// Created once in the constructor and never replaced; the catch blocks abort it, after
		/// which a new NBRatesClient is needed for further calls.
		/// </summary>
		ServiceSoapClient InnerClient; 

		public NBRatesClient()
		{
			var binding = new BasicHttpBinding()
			{
				Name = "GateSoap",
				CloseTimeout = new TimeSpan(0, 1, 0),
				OpenTimeout = new TimeSpan(0, 1, 0),
				ReceiveTimeout = new TimeSpan(0, 10, 0),
				SendTimeout = new TimeSpan(0, 1, 0),
				AllowCookies = false,
				BypassProxyOnLocal = false,
				HostNameComparisonMode = System.ServiceModel.HostNameComparisonMode.StrongWildcard,
				MaxBufferSize = 65536,
				MaxBufferPoolSize = 524288,
				MaxReceivedMessageSize = 65536,
				MessageEncoding = WSMessageEncoding.Text,
				TextEncoding = new System.Text.UTF8Encoding(),
				TransferMode = TransferMode.Buffered,
				UseDefaultWebProxy = true
			};

			// Reader quotas bound the XML the client will parse, for example strings up to 8192
			// characters and nesting up to 32 levels; larger responses fail deserialization.
			binding.ReaderQuotas.MaxDepth = 32;
			binding.ReaderQuotas.MaxStringContentLength = 8192;
			binding.ReaderQuotas.MaxArrayLength = 16384;
			binding.ReaderQuotas.MaxBytesPerRead = 4096;
			binding.ReaderQuotas.MaxNameTableCharCount = 16384;

			// Transport mode means HTTPS with no message-level security, which matches the https
			// endpoint below.
			binding.Security = new BasicHttpSecurity()
			{
				Mode = BasicHttpSecurityMode.Transport
			};

			var address = new EndpointAddress(@"https://services.nbg.gov.ge/Rates/Service.asmx");
			this.InnerClient = new ServiceSoapClient(binding, address);
		}

		public void Open() { InnerClient.Open(); }
		public void Close() { InnerClient.Close(); }

		/// <summary>
		/// სავალუტო კურსების შემოტანა შესაბამისი ბაზისის მიხედვით საქართველოს ეროვნული ბანკიდან 
		/// </summary>
		/// <returns>შემოტანილი კურსების </returns>
		public List<RatesOfExchangeRow> GetExchangeRates(List<string> currencies)
		{
			// Codes are joined with commas, e.g. ["USD","EUR"] gives "USD,EUR"; a null or empty
			// list leaves the string empty, and it is still sent.
			string CurrenciesCode = "";
			List<CurrencyRate> wsResult = null;
			List<RatesOfExchangeRow> resultTable = new List<RatesOfExchangeRow>();
			if (currencies != null)
			{
				if (currencies.Count > 0)
				{
					foreach (string Currency in currencies)
					{
						// The string stays open until a non-blank element starts it, so ["",
						// "USD"] or ["  ", "USD"] both end as "USD" with no leading comma.
						if (string.IsNullOrWhiteSpace(CurrenciesCode))
							CurrenciesCode = Currency;
						else
							CurrenciesCode += "," + Currency;
					}
				}
			}
			// Every failure aborts the inner client and is rethrown as ASException whose message
			// is a resource string formatted with "ExchangeRates"; timeouts and communication
			// errors get their own messages before the general case.
			try
			{
				wsResult = InnerClient.GetCurrentRates(CurrenciesCode);
			}
			catch (System.TimeoutException)
			{
				InnerClient.Abort();
				throw new ASException(String.Format(QuataVik.Core.Resources.ServiceCallTimeOut, "ExchangeRates"));
			}
			catch (CommunicationException)
			{
				InnerClient.Abort();
				throw new ASException(String.Format(QuataVik.Core.Resources.CommunicationFail, "ExchangeRates"));
			}
			catch (Exception)
			{
				InnerClient.Abort();
				throw new ASException(String.Format(QuataVik.Core.Resources.ServiceCallUnexpectedError, "ExchangeRates"));
			}
			// Rate and Quantity are converted to decimal and stored as Rate and Base; Date and
			// Code are copied as they come.
			foreach (CurrencyRate row in wsResult)
			{
				RatesOfExchangeRow wsRow = new RatesOfExchangeRow
				{
					Date = row.Date,
					Curr = row.Code,
					Rate = System.Convert.ToDecimal(row.Rate),
					Base = System.Convert.ToDecimal(row.Quantity)
				};
				resultTable.Add(wsRow);
			}
			return resultTable;
		}

		/// <summary>
		/// Makes the same call with an empty code string and returns the codes in service order;
		/// RateDate ends as the date of the last row, or keeps the caller's value if nothing comes
		/// back.
		/// </summary>
		public List<string> GetCurrencyList(ref DateTime RateDate)
		{
			List<CurrencyRate> wsResult = null;
			List<string> resultTable = new List<string>();
			try
			{
				wsResult = InnerClient.GetCurrentRates("");
			}
			catch (System.TimeoutException)
			{
				InnerClient.Abort();
				throw new ASException(String.Format(QuataVik.Core.Resources.ServiceCallTimeOut, "ExchangeRates"));
			}
			catch (CommunicationException)
			{
				InnerClient.Abort();
				throw new ASException(String.Format(QuataVik.Core.Resources.CommunicationFail, "ExchangeRates"));
			}
			catch (Exception)
			{
				InnerClient.Abort();
				throw new ASException(String.Format(QuataVik.Core.Resources.ServiceCallUnexpectedError, "ExchangeRates"));
			}

			foreach (CurrencyRate row in wsResult)
			{
				RateDate = row.Date;
				resultTable.Add(row.Code);
			}
			return resultTable;
		}

		/// <summary>
		/// ამოწმებს გადმოწერილი ინფორმაცია ხომ არ არსებობს ბაზაში
		/// </summary>
		/// <param name="BOS">ბიზნეს ობიექტი სერვერის ობიექტი</param>
		/// <param name="dateBegin">პერიოდის დასაწყისი</param>
		/// <param name="dateEnd">პერიოდის ბოლო</param>
		/// <param name="currencies">ვალუტების სია</param>
		public bool ExistsExchangeRates(BusinessObjectsServerBase BOS, DateTime dateBegin, DateTime dateEnd, List<string> currencies)
		{
			// One command is reused: the dates are bound once and @Curr is rebound per currency,
			// one round trip each, stopping at the first currency with a row in the inclusive
			// BETWEEN range; an empty list returns false without querying.
			using (SqlCommand Query = new SqlCommand())
			{
				// The connection comes from BOS and is neither opened nor closed here.
				Query.Connection = BOS.Connection();
				Query.CommandText =
				" IF EXISTS(SELECT * FROM CURREXCHG " +
				" WHERE " +
				"     fCUR = @Curr " +
				"   AND fDATE BETWEEN @DateBegin AND @DateEnd) " +
				" SELECT 1 ELSE SELECT 0 ";
				Query.Parameters.Add("@DateBegin", SqlDbType.SmallDateTime).Value = dateBegin;
				Query.Parameters.Add("@DateEnd", SqlDbType.SmallDateTime).Value = dateEnd;
				Query.Parameters.Add("@Curr", SqlDbType.NChar, 3);
				foreach (string currency in currencies)
				{
					Query.Parameters["@Curr"].Value = currency;
					if (Convert.ToInt32(Query.ExecuteScalar()) == 1)
						return true;
				}
			}
			return false;
		}

		/// <summary>
		/// შეინახავს გადმოწერილ სავალუტო კურსებს, ამასწინათ წაშლის იგივე პერიოდისთვის შენახულ კურსებს,უფრო სწორად აახლებს მას
		/// </summary>
		/// <param name="BOS">ბიზნეს ობიექტი სერვერის ობიექტი</param>
		/// <param name="BeginDate">პერიოდის დასაწყისი</param>
		/// <param name="EndDate">პერიოდის ბოლო</param>
		/// <param name="currencies">შესანახი ვალუტები</param>
		/// <param name="rows">გადმოწერილი კურსები</param>
		public void StoreExchangeRates(BusinessObjectsServerBase BOS, DateTime BeginDate, DateTime EndDate, List<string> currencies, List<RatesOfExchangeRow> rows)
		{
			// The deletes and the inserts both run between BeginTrans and CommitTrans of BOS, so
			// old rates in the range are replaced together with the new ones.
			BOS.BeginTrans();
			using (SqlCommand Query = new SqlCommand())
			{
				Query.Connection = BOS.Connection();
				Query.CommandText = "DELETE FROM CURREXCHG WHERE fCUR = @Curr AND fDATE BETWEEN @BeginDate AND @EndDate ";
				Query.Parameters.Add("@BeginDate", SqlDbType.SmallDateTime).Value = BeginDate;
				Query.Parameters.Add("@EndDate", SqlDbType.SmallDateTime).Value = EndDate;
				Query.Parameters.Add("@Curr", SqlDbType.NChar, 3);
				// Every listed currency is cleared for the range first, even one with no new rows,
				// which then has no stored rates in that range.
				foreach (string currency in currencies)
				{
					Query.Parameters["@Curr"].Value = currency;
					Query.ExecuteScalar();
				}
			}

			RatesOfExchangeDataProvider RatesDataProvider = new RatesOfExchangeDataProvider(BOS);
			// Only rows whose Curr matches a listed currency are written, keeping inserts to the
			// currencies just cleared; row dates are not checked against the range.
			foreach (RatesOfExchangeRow row in rows)
			{
				foreach (string currency in currencies)
				{
					if (currency == row.Curr)
					{
						RatesDataProvider.Add(row.Date, row.Curr, row.Rate, row.Base);
					}
				}
			}
			BOS.CommitTrans();
		}
	}
}
