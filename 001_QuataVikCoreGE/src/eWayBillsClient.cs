/*
 * Wraps a generated SOAP client for a remote waybill service. The constructors build an HTTPS
 * BasicHttpBinding sized by the chosen buffer option and open the channel. The public methods
 * forward calls with the stored user name and password. Most of them first let GetUserIdentity
 * fill blank credentials from an optional callback, then turn the returned XmlElement into typed
 * lists or a WayBill by matching element names, treating a RESULT whose STATUS is -100 as a failed
 * login. SaveWayBill sends XML built by StoreWayBillToXML and maps a nonzero status to text from a
 * static error-code table filled on first need. Every catch block hands the exception to
 * eWayBillsClientErrorHandler, which rethrows it as an ASException.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.ServiceModel;
using System.Text;
using System.Xml;            

using QuataVik.Core.GE.eWayBillsGE;
using QuataVik.Core.GE.eWayBills;

namespace QuataVik.Core.GE
{
	/// <summary>
	/// Wrapper around the standard eWayBills WCF service client
	/// </summary>
	public class eWayBillsClient : IDisposable
	{
		/// <summary>
		/// Generated channel client that every wrapper call goes through. It is created and opened
		/// in InitInnerClient and closed by Dispose when it is still in the Opened state.
		/// </summary>
		private WayBillsSoapClient InnerClient;
		private bool mUserChecked = false;

		/// <summary>
		/// Set by the first Dispose call so that a second Dispose, or the finalizer after an
		/// explicit dispose, does nothing more.
		/// </summary>
		private bool disposed = false;

		/// <summary>
		/// Optional delegate that GetUserIdentity invokes to obtain credentials when User is blank.
		/// It stays null for the first two constructors.
		/// </summary>
		private RSIdentityCallback IdentityCallback;
		/// <summary>
		/// Constructor method with default 64K buffer
		/// </summary>
		public eWayBillsClient()
		{
			// The parameterless constructor uses the Small option, which gives a 65536-byte limit
			// on received messages.
			InitInnerClient(eWayBillsClientBufferSize.Small);
			IdentityCallback = null;
		}

		/// <summary>
		/// Constructor method with optional buffer size parameter
		/// </summary>
		/// <param name="BufferSize">64'000, 500'000 or 5'000'000</param>
		public eWayBillsClient(eWayBillsClientBufferSize BufferSize)
		{
			InitInnerClient(BufferSize);
			IdentityCallback = null;
		}

		/// <summary>
		/// Constructor method with Identity callback delegate to be called when the user credentials are required 
		/// </summary>
		/// <param name="BufferSize">64'000, 500'000 or 5'000'000</param>
		public eWayBillsClient(eWayBillsClientBufferSize BufferSize, RSIdentityCallback IdentityCallback)
		{
			// The callback is stored before InitInnerClient runs. InitInnerClient resets only the
			// credentials and the ids, so the callback survives it.
			this.IdentityCallback = IdentityCallback;
			InitInnerClient(BufferSize);
		}

		#region Configuration

		/// <summary>
		/// Builds the binding and the endpoint, creates the channel client and opens it. It also
		/// clears the credentials and sets UnId and ServiceUserId back to -1, so a freshly built
		/// client has no identity until User and Password are set or the callback supplies them.
		/// Open is called here, so a connection failure surfaces from the constructor.
		/// </summary>
		private void InitInnerClient(eWayBillsClientBufferSize BufferSize)
		{
			// The receive timeout is ten minutes, while open, close and send are each one minute.
			// This lets a slow, large reply still be read.
			BasicHttpBinding binding = new BasicHttpBinding()
			{
				Name = "GateSoap",
				CloseTimeout = new TimeSpan(0, 1, 0),
				OpenTimeout = new TimeSpan(0, 1, 0),
				ReceiveTimeout = new TimeSpan(0, 10, 0),
				SendTimeout = new TimeSpan(0, 1, 0),
				AllowCookies = false,
				BypassProxyOnLocal = false,
				HostNameComparisonMode = HostNameComparisonMode.StrongWildcard
			};

			// Maps the enum to a byte limit: Small gives 65536, Medium 500000 and Big 5000000. A
			// value outside these three cases leaves MaxReceivedMessageSize at the binding's
			// default.
			switch (BufferSize)
			{
				case eWayBillsClientBufferSize.Small:
					binding.MaxReceivedMessageSize = 65536L;
					break;
				case eWayBillsClientBufferSize.Medium:
					binding.MaxReceivedMessageSize = 500000L;
					break;
				case eWayBillsClientBufferSize.Big:
					binding.MaxReceivedMessageSize = 5000000L;
					break;
			}
			// In buffered mode MaxBufferSize must equal MaxReceivedMessageSize, so it is copied
			// across. The largest option, 5000000, fits in an int.
			binding.MaxBufferSize = Convert.ToInt32(binding.MaxReceivedMessageSize);
			// The buffer pool is eight times the message limit; for Medium that is 500000 × 8 =
			// 4000000 bytes. The checked context turns an overflow into an exception instead of
			// wrapping around.
			binding.MaxBufferPoolSize = checked(binding.MaxReceivedMessageSize * 8L);
			binding.MessageEncoding = WSMessageEncoding.Text;
			binding.TextEncoding = new UTF8Encoding();
			binding.TransferMode = TransferMode.Buffered;
			binding.UseDefaultWebProxy = true;
			// These reader quotas limit how the reply XML is deserialized. A single text value
			// longer than 8192 characters, or nesting deeper than 32 levels, makes WCF reject the
			// message.
			binding.ReaderQuotas.MaxDepth = 32;
			binding.ReaderQuotas.MaxStringContentLength = 8192;
			binding.ReaderQuotas.MaxArrayLength = 16384;
			binding.ReaderQuotas.MaxBytesPerRead = 4096;
			binding.ReaderQuotas.MaxNameTableCharCount = 16384;
			binding.Security = new BasicHttpSecurity();
			// Transport mode means the messages travel only over HTTPS, which matches the https
			// endpoint used below.
			binding.Security.Mode = BasicHttpSecurityMode.Transport;

			EndpointAddress address = new EndpointAddress("https://services.rs.ge/WayBillService/WayBillService.asmx");
			// The endpoint address is fixed in code. Only the buffer size and the callback can be
			// chosen by the caller.
			InnerClient = new WayBillsSoapClient(binding, address);
			mUserChecked = false;
			mUser = "";
			mPassword = "";
			un_id = -1;
			s_user_id = -1;
			// Opening here means the channel is already in the Opened state by the time Dispose
			// checks it.
			InnerClient.Open();
		}

		#endregion

		#region IDisposable implementation

		/// <summary>
		/// Implemented explicitly, so Dispose is reached through a using block or a cast to
		/// IDisposable, not through a plain instance call. SuppressFinalize stops the finalizer
		/// from running after an explicit dispose.
		/// </summary>
		void IDisposable.Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The finalizer passes false, so it never touches InnerClient. Managed objects may already
		/// have been finalized at that point.
		/// </summary>
		~eWayBillsClient()
		{
			Dispose(false);
		}

		/// <summary>
		/// Standard dispose pattern: disposing is true only on the explicit path. Derived classes
		/// can override this to release their own resources, and should call the base version.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				// Close is attempted only when the channel is Opened. A channel in any other
				// state, such as Faulted or already Closed, is left as it is.
				if ((disposing) && (InnerClient.State == CommunicationState.Opened)) { InnerClient.Close(); }
				disposed = true;
			}
		}

		#endregion

		#region Properties

		//These are the user name and password credentials used in the methods below. If not set, the IdentityCallback callback method will be called
		//to get them from the client (front end) application. 
		private string mUser = "";
		/// <summary>
		/// User name of the service user valid in the eWayBills environment 
		/// </summary>
		public string User
		{
			get { return mUser; }
			set
			{ 
				// Changing the user invalidates any earlier check. UnId and ServiceUserId go back
				// to -1 until CheckServiceUser runs again with the new name.
				mUserChecked = false;
				un_id = -1;
				s_user_id = -1;
				mUser = value;
			}
		}

		private string mPassword = "";
		/// <summary>
		/// Password of the service user valid in the eWayBills environment 
		/// </summary>
		public string Password
		{
			get { return mPassword; }
			set
			{
				// Like the User setter, changing the password clears the checked flag and both
				// ids, so they never describe a different credential pair.
				mUserChecked = false;
				un_id = -1;
				s_user_id = -1;
				mPassword = value;
			}
		}

		/// <summary>
		/// Filled through the out parameter of chek_service_user in CheckServiceUser. It stays -1
		/// until a check has run for the current credentials.
		/// </summary>
		private int un_id = -1;
		/// <summary>
		/// Internal identifier of service user valid in the eWayBills environment
		/// </summary>
		public int UnId
		{
			get { return un_id; }
		}
		/// <summary>
		/// Second out value from chek_service_user. It is reset to -1 together with un_id whenever
		/// the credentials or the client change.
		/// </summary>
		private int s_user_id = -1;
		/// <summary>
		/// Internal identifier of service user valid in the eWayBills environment
		/// </summary>
		public int ServiceUserId
		{
			get { return s_user_id; }
		}

		#endregion

		#region InnerService Wrappers

		/// <summary>
		/// If no user name and password are assigned to the client, the client may try to obtain them using IdentityCallback, defined on the client instantiation
		/// </summary>
		public void GetUserIdentity()
		{
			try
			{
				// The callback is consulted only when User is null or whitespace. Once a name is
				// present, later calls keep using it and the callback is not asked again.
				if (string.IsNullOrWhiteSpace(User) && IdentityCallback != null)
				{
					// The backing fields are passed by ref, so the callback writes them directly.
					// The property setters, and their reset of the ids, do not run on this path.
					IdentityCallback(ref mUser, ref mPassword);
				}
			}
			catch (Exception ex)
			{
				// Anything the callback throws is rethrown as an ASException through the common
				// handler.
				eWayBillsClientErrorHandler(ex);
			}
		}
		/// <summary>
		/// Checks the client user credentials on the eWayBills environment using the user name and password provided. 
		/// Returns true if the credentials are correct and the user is allowed to log in; false otherwise
		/// </summary>
		public bool CheckServiceUser()
		{
			try
			{
				// The service fills un_id and s_user_id through out parameters in the same call
				// that returns the pass/fail flag. This method does not call GetUserIdentity, so
				// blank credentials are sent as they are.
				mUserChecked = InnerClient.chek_service_user(User, Password, out un_id, out s_user_id);
				return mUserChecked;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return false;
			}
		}
		/// <summary>
		/// Gets the list of service users using the master user credentials provided
		/// </summary>
		/// <param name="MasterUser">master user name</param>
		/// <param name="MasterPassword">master password</param>
		/// <returns></returns>
		public List<ServiceUser> GetServiceUsers(string MasterUser, string MasterPassword)
		{
			try
			{
				// Uses the master credentials passed in, not User and Password, so it works
				// without any service user being set.
				XmlElement UsersResponse = InnerClient.get_service_users(MasterUser, MasterPassword);
				List<ServiceUser> res = new List<ServiceUser>();
				// A reply is parsed only when its root is named ServiceUsers and has children. A
				// RESULT root with STATUS -100 becomes a login error; any other shape falls
				// through to an empty list.
				if ((UsersResponse.HasChildNodes) && (UsersResponse.Name == "ServiceUsers"))
				{
					foreach (XmlNode Child in UsersResponse.ChildNodes)
					{
						ServiceUser user = new ServiceUser();
						// Children with other names are skipped, and the ServiceUser created for
						// them is discarded. Field names that are not recognized are ignored, so
						// each unmatched property keeps its default.
						if (Child.Name == "ServiceUser")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								// Each child of a ServiceUser is cast to XmlElement by the
								// foreach. ID and UN_ID go through int.Parse, so an empty value
								// raises a FormatException, which reaches the caller as an
								// ASException.
								if (Field.Name == "ID")
									user.Id = int.Parse(Field.InnerText);
								else if (Field.Name == "USER_NAME")
									user.UserName = Field.InnerText;
								else if (Field.Name == "UN_ID")
									user.UNID = int.Parse(Field.InnerText);
								else if (Field.Name == "IP")
									user.IP = Field.InnerText;
								else if (Field.Name == "NAME")
									user.Name = Field.InnerText;
							}
							res.Add(user);
						}
					}
				}
				else if ((UsersResponse.Name == "RESULT") && (UsersResponse.ChildNodes[0].Name == "STATUS") &&
						 (UsersResponse.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				// An empty list means the call succeeded at the transport level but the reply held
				// no matching rows, or had a root that was not recognized.
				return res;
			}
			catch (Exception ex)
			{
				// eWayBillsClientErrorHandler throws in every case, so the null after it is not
				// returned to the caller.
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Method used to update service user registered on the eWayBills. These service user settings are usually managed by the service user through 
		/// the eWayBills web site, however, use of these properties programmatically as user helper IP and name is required for the service client identification.  
		/// </summary>
		/// <param name="MasterUser">master user name</param>
		/// <param name="MasterPassword">master password</param>
		/// <param name="IP">The IP address of the service user</param>
		/// <param name="Name">Service user helper name</param>
		/// <param name="su">Service user name to be updated with IP address and name</param>
		/// <param name="sp">Service user password not to be modified</param>
		/// <returns></returns>
		public bool UpdateServiceUser(string MasterUser, string MasterPassword, string IP, string Name, string su, string sp)
		{
			// Passes all six arguments straight through and returns the service's boolean. Like
			// GetServiceUsers, it authenticates with the master credentials, not the stored ones.
			try { return InnerClient.update_service_user(MasterUser, MasterPassword, IP, Name, su, sp); }
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return false;
			}
		}

		/// <summary>
		/// Returns the IP address of the client
		/// </summary>
		/// <returns></returns>
		public string WhatIsMyIP()
		{
			// Needs no credentials and does not call GetUserIdentity. The returned string is
			// whatever address the service reports for this caller.
			try { return InnerClient.what_is_my_ip(); }
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the list of excise codes available through the eWayBills service using such service user credentials. 
		/// Optional code parameter allows to filter the codes by given code mask
		/// </summary>
		/// <param name="Code"></param>
		/// <returns></returns>
		public List<Excise> GetExcises(string Code = "")
		{
			try
			{
				// Credentials are resolved before the call because User and Password are read as
				// arguments on the next line. If the callback were called afterwards, the first
				// request would go out with blank credentials.
				GetUserIdentity();
				// An empty Code is passed through as the filter, so the server decides what an
				// empty mask returns.
				XmlElement ExcisesResponse = InnerClient.get_akciz_codes(User, Password, Code);
				List<Excise> res = new List<Excise>();
				// Follows the same parsing pattern as GetServiceUsers, with AKCIZ_CODES as the
				// list element and AKCIZ_CODE as each row. AKCIS_GANAKV is parsed with the
				// invariant culture, so "12.5" reads as 12.5 whatever the machine's culture is.
				if ((ExcisesResponse.HasChildNodes) && (ExcisesResponse.Name == "AKCIZ_CODES"))
				{
					foreach (XmlNode Child in ExcisesResponse.ChildNodes)
					{
						Excise excise = new Excise();
						if (Child.Name == "AKCIZ_CODE")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
									excise.Id = int.Parse(Field.InnerText);
								else if (Field.Name == "TITLE")
									excise.Name = Field.InnerText;
								else if (Field.Name == "MEASUREMENT")
									excise.Measurement = Field.InnerText;
								else if (Field.Name == "SAKON_KODI")
									excise.Code = Field.InnerText;
								else if (Field.Name == "AKCIS_GANAKV")
									excise.Rate = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
							}
							res.Add(excise);
						}
					}
				}
				else if ((ExcisesResponse.Name == "RESULT") && (ExcisesResponse.ChildNodes[0].Name == "STATUS") &&
							(ExcisesResponse.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				// A RESULT reply with a status other than -100 is not treated as an error here and
				// yields an empty list.
				return res;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the list of WayBill types available 
		/// </summary>
		/// <returns></returns>
		public List<WayBillType> WayBillTypes()
		{
			try
			{
				GetUserIdentity();
				// Same request-and-parse pattern as GetExcises. Each WAYBILL_TYPE row contributes
				// only its ID and NAME fields.
				XmlElement TypesResponse = InnerClient.get_waybill_types(User, Password);
				List<WayBillType> res = new List<WayBillType>();
				if ((TypesResponse.HasChildNodes) && (TypesResponse.Name == "WAYBILL_TYPES"))
				{
					foreach (XmlNode Child in TypesResponse.ChildNodes)
					{
						WayBillType WBType = new WayBillType();
						if (Child.Name == "WAYBILL_TYPE")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
									WBType.Id = int.Parse(Field.InnerText);
								else if (Field.Name == "NAME")
									WBType.Name = Field.InnerText;
							}
							res.Add(WBType);
						}
					}
				}
				else if ((TypesResponse.Name == "RESULT") && (TypesResponse.ChildNodes[0].Name == "STATUS") &&
						(TypesResponse.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				return res;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the list of measurement units used by the service
		/// </summary>
		/// <returns></returns>
		public List<WayBillUnit> WayBillUnits()
		{
			try
			{
				GetUserIdentity();
				// Same pattern again, with WAYBILL_UNITS as the list element and WAYBILL_UNIT as
				// each row, reading only ID and NAME.
				XmlElement UnitsResponse = InnerClient.get_waybill_units(User, Password);
				List<WayBillUnit> res = new List<WayBillUnit>();
				if ((UnitsResponse.HasChildNodes) && (UnitsResponse.Name == "WAYBILL_UNITS"))
				{
					foreach (XmlNode Child in UnitsResponse.ChildNodes)
					{
						WayBillUnit WBUnit = new WayBillUnit();
						if (Child.Name == "WAYBILL_UNIT")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
									WBUnit.Id = int.Parse(Field.InnerText);
								else if (Field.Name == "NAME")
									WBUnit.Name = Field.InnerText;
							}
							res.Add(WBUnit);
						}
					}
				}
				else if ((UnitsResponse.Name == "RESULT") && (UnitsResponse.ChildNodes[0].Name == "STATUS") &&
						(UnitsResponse.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				return res;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the list of transport types available 
		/// </summary>
		/// <returns></returns>
		public List<TransportType> TransportTypes()
		{
			try
			{
				GetUserIdentity();
				// Same pattern, with TRANSPORT_TYPES as the list element and TRANSPORT_TYPE as
				// each row, reading only ID and NAME.
				XmlElement TypesResponse = InnerClient.get_trans_types(User, Password);
				List<TransportType> res = new List<TransportType>();
				if ((TypesResponse.HasChildNodes) && (TypesResponse.Name == "TRANSPORT_TYPES"))
				{
					foreach (XmlNode Child in TypesResponse.ChildNodes)
					{
						TransportType TrType = new TransportType();
						if (Child.Name == "TRANSPORT_TYPE")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
									TrType.Id = int.Parse(Field.InnerText);
								else if (Field.Name == "NAME")
									TrType.Name = Field.InnerText;
							}
							res.Add(TrType);
						}
					}
				}
				else if ((TypesResponse.Name == "RESULT") && (TypesResponse.ChildNodes[0].Name == "STATUS") &&
							(TypesResponse.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				return res;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the list of error codes and texts available by the service
		/// </summary>
		/// <returns></returns>
		public List<ErrorCode> GetErrorCodes()
		{
			try
			{
				GetUserIdentity();
				// This list also feeds ErrorsDictionary when SaveWayBill first needs a message.
				// TYPE is parsed as a short, so a value outside −32768..32767 throws.
				XmlElement TypesResponse = InnerClient.get_error_codes(User, Password);
				List<ErrorCode> res = new List<ErrorCode>();
				if ((TypesResponse.HasChildNodes) && (TypesResponse.Name == "ERROR_CODES"))
				{
					foreach (XmlNode Child in TypesResponse.ChildNodes)
					{
						ErrorCode WBType = new ErrorCode();
						if (Child.Name == "ERROR_CODE")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
									WBType.Id = int.Parse(Field.InnerText);
								else if (Field.Name == "TEXT")
									WBType.Text = Field.InnerText;
								else if (Field.Name == "TYPE")
									WBType.Type = short.Parse(Field.InnerText);
							}
							res.Add(WBType);
						}
					}
				}
				else if ((TypesResponse.Name == "RESULT") && (TypesResponse.ChildNodes[0].Name == "STATUS") &&
							(TypesResponse.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				return res;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the name of the tax payer using the TIN, provided
		/// </summary>
		/// <param name="tin"></param>
		public string GetNameFromTIN(string tin)
		{
			try
			{
				GetUserIdentity();
				// Returns the service's string unchanged. Any empty or "not found" value is
				// whatever the server sends.
				return InnerClient.get_name_from_tin(User, Password, tin);
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Checks whether the tax payer identified by the TIN provided is a registered VAT payer. Returns true if the result is "true", 
		/// false otherwise
		/// </summary>
		/// <param name="tin"></param>
		/// <returns></returns>
		public bool IsVATPayer(string tin)
		{
			try
			{
				GetUserIdentity();
				// Returns the service's boolean directly. On any exception the handler throws, so
				// a failed call never shows up as false.
				return InnerClient.is_vat_payer_tin(User, Password, tin);
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return false;
			}
		}

		/// <summary>
		/// Gets the list of car numbers available through the service
		/// </summary>
		/// <returns></returns>
		public List<string> GetCarNumbers()
		{
			try
			{
				GetUserIdentity();
				List<string> carNumbers = new List<string>();
				// This operation reports its outcome as an int status and delivers the XML through
				// an out parameter, unlike the list calls above, which return the XML itself.
				int Status = InnerClient.get_car_numbers(User, Password, out XmlElement CarNumbersResponse);
				// Status 1 means success. -1 and -100 become unknown-error and login-failed
				// exceptions. Any other status falls through and returns an empty list.
				if (Status == 1)
				{
					if ((CarNumbersResponse.HasChildNodes) && (CarNumbersResponse.Name == "CAR_NUMBERS"))
					{
						foreach (XmlNode Child in CarNumbersResponse.ChildNodes)
						{
							if (Child.Name == "CAR_NUMBER")
							{
								// A CAR_NUMBER row is taken as its whole InnerText, with no inner
								// fields to pick apart.
								carNumbers.Add(Child.InnerText);
							}
						}
					}
				}
				else if (Status == -1)
				{
					throw new ASException(Resources.RSUnknownError);
				}
				else if (Status == -100)
				{
					throw new ASException(Resources.RSLoginFailed);
				}
				return carNumbers;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Gets the list of barcodes / product nomenclatures available through the eWayBills service 
		/// Optional code parameter allows to filter the barcodes by the given code mask
		/// </summary>
		/// <param name="Code"></param>
		/// <returns></returns>
		public List<Barcode> GetBarCodes(string Code = "")
		{
			try
			{
				GetUserIdentity();
				List<Barcode> barCodes = new List<Barcode>();
				// Uses the same status convention as get_car_numbers: 1 for success, -1 for an
				// unknown error and -100 for a failed login.
				int Status = InnerClient.get_bar_codes(User, Password, Code, out XmlElement BarcodesResponse);
				if (Status == 1)
				{
					if ((BarcodesResponse.HasChildNodes) && (BarcodesResponse.Name == "BAR_CODES"))
					{
						foreach (XmlNode Child in BarcodesResponse.ChildNodes)
						{
							Barcode barCode = new Barcode();
							if (Child.Name == "BAR_CODE")
							{
								// UNIT_ID and A_ID are parsed without an emptiness check, so a
								// blank value in either makes the whole call fail.
								foreach (XmlElement Field in Child.ChildNodes)
								{
									if (Field.Name == "CODE")
										barCode.Code = Field.InnerText;
									else if (Field.Name == "NAME")
										barCode.Name = Field.InnerText;
									else if (Field.Name == "UNIT_ID")
										barCode.UnitId = int.Parse(Field.InnerText);
									else if (Field.Name == "UNIT_TXT")
										barCode.UnitText = Field.InnerText;
									else if (Field.Name == "A_ID")
										barCode.ExciseId = int.Parse(Field.InnerText);
								}
								barCodes.Add(barCode);
							}
						}
					}
				}
				else if (Status == -1)
				{
					throw new ASException(Resources.RSUnknownError);
				}
				else if (Status == -100)
				{
					throw new ASException(Resources.RSLoginFailed);
				}
				// For a status other than 1, -1 or -100, this is the empty list created before the
				// call.
				return barCodes;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		#endregion

		#region WayBill methods
		/// <summary>
		/// Returns the list of WayBills fitting the request parameters provided
		/// </summary>
		/// <param name="request"></param>
		/// <returns></returns>
		public List<WayBillsResponseRow> GetWaybills(WayBillsRequest request)
		{
			try
			{
				GetUserIdentity();
				DateTime? dt = null;
				// The filter values in the request are forwarded positionally. Types, statuses and
				// user ids are first turned into strings by the request's own helpers.
				XmlElement WayBills = InnerClient.get_waybills(User, Password, request.TypesToString(), request.BuyerTIN, request.StatusesToString()
							, request.CarNumber, request.BeginDateStart, request.BeginDateEnd, request.CreateDateStart, request.CreateDateEnd
							, request.DriverTIN, request.DeliveryDateStart, request.DeliveryDateEnd, request.FullAmount, request.WayBillNumber
							, request.CloseDateStart, request.CloseDateEnd, request.UserIdsToString(), request.Comment);
				List<WayBillsResponseRow> wbs = new List<WayBillsResponseRow>();
				// Each WAYBILL row becomes one WayBillsResponseRow. Rows with another element name
				// are skipped, and unknown field names are ignored.
				if ((WayBills.HasChildNodes) && (WayBills.Name == "WAYBILL_LIST"))
				{
					foreach (XmlNode Child in WayBills.ChildNodes)
					{
						WayBillsResponseRow wb = new WayBillsResponseRow();
						if (Child.Name == "WAYBILL")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
								{
									// The string copy WayBillID is set only for a nonzero id, so
									// an id of 0 leaves it at its default. ParentInvoiceIDStr and
									// InvoiceIDStr follow the same rule.
									wb.Id = int.Parse(Field.InnerText);
									if (wb.Id != 0)
										wb.WayBillID = wb.Id.ToString();
								}
								else if (Field.Name == "TYPE")
									wb.Type = int.Parse(Field.InnerText);
								else if (Field.Name == "CREATE_DATE")
									wb.CreateDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
								else if (Field.Name == "BUYER_NAME")
									wb.BuyerName = Field.InnerText;
								else if (Field.Name == "BUYER_TIN")
									wb.BuyerTIN = Field.InnerText;
								else if (Field.Name == "START_ADDRESS")
									wb.StartAddress = Field.InnerText;
								else if (Field.Name == "END_ADDRESS")
									wb.EndAddress = Field.InnerText;
								else if (Field.Name == "DRIVER_TIN")
									wb.DriverTIN = Field.InnerText;
								else if (Field.Name == "DRIVER_NAME")
									wb.DriverName = Field.InnerText;
								else if (Field.Name == "TRANSPORT_COAST")
									wb.TransportCost = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
								else if (Field.Name == "RECEPTION_INFO")
									wb.ReceptionInfo = Field.InnerText;
								else if (Field.Name == "RECEIVER_INFO")
									wb.ReceiverInfo = Field.InnerText;
								else if (Field.Name == "DELIVERY_DATE")
								{
									// An empty DELIVERY_DATE or CLOSE_DATE in a list row is not
									// parsed, so the date is left null.
									dt = string.IsNullOrWhiteSpace(Field.InnerText) ? (DateTime?)null : DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
									// ParseExact with the invariant culture expects the exact
									// pattern: four-digit year, two-digit month and day, a literal
									// T, then a 24-hour time to the second. Any other layout
									// throws.
									if (dt.HasValue)
										wb.DeliveryDate = dt;
								}
								else if (Field.Name == "STATUS")
									wb.Status = int.Parse(Field.InnerText);
								else if (Field.Name == "ACTIVATE_DATE")
									wb.ActivateDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
								else if (Field.Name == "PAR_ID")
								{
									// Unlike ParseWayBill, list rows parse PAR_ID and INVOICE_ID
									// without an emptiness check, so a blank value raises a
									// FormatException.
									wb.ParentInvoiceId = int.Parse(Field.InnerText);
									if (wb.ParentInvoiceId != 0)
										wb.ParentInvoiceIDStr = wb.ParentInvoiceId.ToString();
								}
								else if (Field.Name == "INVOICE_ID")
								{
									wb.InvoiceId = int.Parse(Field.InnerText);
									if (wb.InvoiceId != 0)
										wb.InvoiceIDStr = wb.InvoiceId.ToString();
								}
								else if (Field.Name == "FULL_AMOUNT")
									wb.FullAmount = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
								else if (Field.Name == "CAR_NUMBER")
									wb.CarNumber = Field.InnerText;
								else if (Field.Name == "WAYBILL_NUMBER")
									wb.WayBillNumber = Field.InnerText;
								else if (Field.Name == "CLOSE_DATE")
								{
									dt = string.IsNullOrWhiteSpace(Field.InnerText) ? (DateTime?)null : DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
									if (dt.HasValue)
										wb.CloseDate = dt;
								}
								else if (Field.Name == "S_USER_ID")
								{
									// UserIDStr is filled even when the id is 0. That differs from
									// the id, invoice and parent-invoice string copies above.
									wb.UserId = int.Parse(Field.InnerText);
									wb.UserIDStr = wb.UserId.ToString();
								}
								else if (Field.Name == "BEGIN_DATE")
									wb.BeginDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
								else if (Field.Name == "WAYBILL_COMMENT")
									wb.Comment = Field.InnerText;
								else if (Field.Name == "IS_CONFIRMED")
									wb.IsConfirmed = Field.InnerText != "0";
								else if (Field.Name == "IS_CORRECTED")
									wb.IsCorrected = Field.InnerText != "0";
								else if (Field.Name == "BUYER_ST")
									wb.BuyerSt = Field.InnerText;
							}
							// A row is added only after all of its fields have been read. A parse
							// failure in any field aborts the whole list, not just that row.
							wbs.Add(wb);
						}
					}
				}
				else if ((WayBills.Name == "RESULT") && (WayBills.ChildNodes[0].Name == "STATUS") &&
						(WayBills.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				// The same list is returned for an empty WAYBILL_LIST and for a RESULT reply whose
				// status is not -100.
				return wbs;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Loads the WayBill from the eWayBills service using the ID of the WayBill in the service database 
		/// </summary>
		/// <param name="WayBillId"></param>
		/// <returns></returns>
		public WayBill LoadWayBillByID(int WayBillId)
		{
			try
			{
				GetUserIdentity();
				// Fetches one waybill by its numeric id and hands the XML to ParseWayBill. That
				// method also performs the -100 login check.
				XmlElement WayBillNode = InnerClient.get_waybill(User, Password, WayBillId);
				return ParseWayBill(WayBillNode);
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Loads the WayBill from the eWayBills service using the WayBill number provided 
		/// </summary>
		/// <param name="WayBillNumber"></param>
		/// <returns></returns>
		public WayBill LoadWayBillByNumber(string WayBillNumber)
		{
			try
			{
				GetUserIdentity();
				// Same as LoadWayBillByID except that the lookup is by waybill number. The parsing
				// is shared through ParseWayBill.
				XmlElement WayBillNode = InnerClient.get_waybill_by_number(User, Password, WayBillNumber);
				return ParseWayBill(WayBillNode);
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Parses the response given by the eWayBills service to get the WayBill object from the XML
		/// </summary>
		/// <param name="node"></param>
		/// <returns></returns>
		private WayBill ParseWayBill(XmlNode node)
		{
			// Always returns a WayBill. If the root is neither WAYBILL nor a -100 RESULT, the
			// object comes back with default values instead of an error.
			WayBill res = new WayBill();
			// Nested lists are handled first. The remaining top-level elements are matched one at
			// a time, and optional numeric fields are parsed only when their text is not blank.
			if ((node.HasChildNodes) && (node.Name == "WAYBILL"))
			{
				foreach (XmlNode Child in node.ChildNodes)
				{
					if (Child.Name == "SUB_WAYBILLS")
					{
						// A collection is created only when its list element is present in the
						// reply. If SUB_WAYBILLS, GOODS_LIST or WOOD_DOCS_LIST is missing, that
						// property is not assigned here.
						res.SubWayBills = new List<SubWayBill>();
						foreach (XmlElement item in Child.ChildNodes)
						{
							if (item.Name == "SUB_WAYBILL")
							{
								SubWayBill swb = new SubWayBill();
								foreach (XmlElement Field in item.ChildNodes)
								{
									if (Field.Name == "ID")
										swb.Id = int.Parse(Field.InnerText);
									else if (Field.Name == "WAYBILL_NUMBER")
										swb.WayBillNumber = Field.InnerText;
									else if (Field.Name == "BUYER_TIN")
										swb.BuyerTIN = Field.InnerText;
									else if (Field.Name == "BUYER_NAME")
										swb.BuyerName = Field.InnerText;
									else if (Field.Name == "FULL_AMOUNT")
										swb.FullAmount = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
									else if (Field.Name == "STATUS")
										swb.Status = int.Parse(Field.InnerText);
									else if ((Field.Name == "TOTAL_QUANTITY") && !string.IsNullOrWhiteSpace(Field.InnerText))
										swb.TotalQTY = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
								}
								res.SubWayBills.Add(swb);
							}
						}
					}

					else if (Child.Name == "GOODS_LIST")
					{
						// Good ids are parsed as long, while waybill and sub-waybill ids are int.
						// A blank A_ID or VAT_TYPE leaves the property at its default, whereas a
						// blank QUANTITY or PRICE throws.
						res.Goods = new List<Good>();
						foreach (XmlElement item in Child.ChildNodes)
						{
							if (item.Name == "GOODS")
							{
								Good good = new Good();
								foreach (XmlElement Field in item.ChildNodes)
								{
									if (Field.Name == "ID")
										good.Id = long.Parse(Field.InnerText);
									else if (Field.Name == "W_NAME")
										good.Name = Field.InnerText;
									else if (Field.Name == "UNIT_ID")
										good.UnitId = int.Parse(Field.InnerText);
									else if (Field.Name == "UNIT_TXT")
										good.UnitText = Field.InnerText;
									else if (Field.Name == "QUANTITY")
										good.Quantity = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
									else if (Field.Name == "PRICE")
										good.Price = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
									else if (Field.Name == "STATUS")
										good.Status = int.Parse(Field.InnerText);
									else if (Field.Name == "AMOUNT")
										good.Amount = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
									else if (Field.Name == "BAR_CODE")
										good.BarCode = Field.InnerText;
									else if (Field.Name == "QUANTITY_EXT")
										good.QuantityExt = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
									else if (Field.Name == "A_ID")
									{
										// An excise code is optional on a goods line, so an empty
										// A_ID is skipped rather than parsed.
										if (!string.IsNullOrWhiteSpace(Field.InnerText))
											good.ExciseId = int.Parse(Field.InnerText);
									}
									else if (Field.Name == "VAT_TYPE")
									{
										if (!string.IsNullOrWhiteSpace(Field.InnerText))
											good.VATType = int.Parse(Field.InnerText);
									}
									else if ((Field.Name == "QUANTITY_F") && !string.IsNullOrWhiteSpace(Field.InnerText))
										good.QuantityF = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);

								}
								res.Goods.Add(good);
							}
						}
					}

					else if (Child.Name == "WOOD_DOCS_LIST")
					{
						// Each WOODDOCUMENT row becomes a WoodDoc. A blank ID or STATUS is
						// skipped, but DOC_DATE must match the full timestamp pattern.
						res.WoodDocs = new List<WoodDoc>();
						foreach (XmlElement item in Child.ChildNodes)
						{
							if (item.Name == "WOODDOCUMENT")
							{
								WoodDoc woodDoc = new WoodDoc();
								foreach (XmlElement Field in item.ChildNodes)
								{
									if (Field.Name == "ID")
									{
										// This is the only list whose ID field is guarded against
										// empty text.
										if (!string.IsNullOrWhiteSpace(Field.InnerText))
											woodDoc.Id = int.Parse(Field.InnerText);
									}
									else if (Field.Name == "DOC_N")
										woodDoc.DocN = Field.InnerText;
									else if (Field.Name == "DOC_DATE")
										woodDoc.DocDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
									else if (Field.Name == "DOC_DESC")
										woodDoc.DocDesc = Field.InnerText;
									else if ((Field.Name == "STATUS") && !string.IsNullOrWhiteSpace(Field.InnerText))
										woodDoc.Status = int.Parse(Field.InnerText);
								}
								res.WoodDocs.Add(woodDoc);
							}
						}
					}

					else if (Child.Name == "ID") res.Id = int.Parse(Child.InnerText);
					else if (Child.Name == "TYPE") res.Type = int.Parse(Child.InnerText);
					else if (Child.Name == "CREATE_DATE") res.CreateDate = DateTime.ParseExact(Child.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
					else if (Child.Name == "BUYER_NAME") res.BuyerName = Child.InnerText;
					else if (Child.Name == "BUYER_TIN") res.BuyerTIN = Child.InnerText;
					else if (Child.Name == "CHEK_BUYER_TIN") res.CheckBuyerTIN = Child.InnerText == "1";
					else if (Child.Name == "START_ADDRESS") res.StartAddress = Child.InnerText;
					else if (Child.Name == "END_ADDRESS") res.EndAddress = Child.InnerText;
					else if (Child.Name == "DRIVER_TIN") res.DriverTIN = Child.InnerText;
					else if (Child.Name == "DRIVER_NAME") res.DriverName = Child.InnerText;
					else if (Child.Name == "CHEK_DRIVER_TIN") res.CheckDriverTIN = Child.InnerText == "1";
					else if (Child.Name == "TRANSPORT_COAST")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.TransportCost = decimal.Parse(Child.InnerText, CultureInfo.InvariantCulture);
					}
					else if (Child.Name == "RECEPTION_INFO") res.ReceptionInfo = Child.InnerText;
					else if (Child.Name == "RECEIVER_INFO") res.ReceiverInfo = Child.InnerText;
					else if (Child.Name == "DELIVERY_DATE")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.DeliveryDate = DateTime.ParseExact(Child.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
					}
					else if (Child.Name == "STATUS") res.Status = int.Parse(Child.InnerText);
					else if (Child.Name == "ACTIVATE_DATE") res.ActivateDate = DateTime.ParseExact(Child.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
					else if (Child.Name == "SELER_UN_ID") res.SellerUnId = int.Parse(Child.InnerText);
					else if (Child.Name == "PAR_ID")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.ParentInvoiceId = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "INVOICE_ID")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.InvoiceId = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "FULL_AMOUNT") res.FullAmount = decimal.Parse(Child.InnerText, CultureInfo.InvariantCulture);
					else if (Child.Name == "FULL_AMOUNT_TXT") res.FullAmountTxt = Child.InnerText;
					else if (Child.Name == "CAR_NUMBER") res.CarNumber = Child.InnerText;
					else if (Child.Name == "WAYBILL_NUMBER") res.WayBillNumber = Child.InnerText;
					else if (Child.Name == "CLOSE_DATE")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.CloseDate = DateTime.ParseExact(Child.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
					}
					else if (Child.Name == "S_USER_ID")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.UserId = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "BEGIN_DATE")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.BeginDate = DateTime.ParseExact(Child.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
					}
					else if (Child.Name == "TRAN_COST_PAYER")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.TransportCostPayer = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "TRANS_ID")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.TransportType = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "TRANS_TXT") res.TransportText = Child.InnerText;
					else if (Child.Name == "COMMENT") res.Comment = Child.InnerText;
					else if (Child.Name == "IS_CONFIRMED") res.IsConfirmed = Child.InnerText != "0";
					else if (Child.Name == "CONFIRMATION_DATE")
					{
						// CONFIRMATION_DATE uses a different layout from the other dates:
						// two-digit day, three-letter month abbreviation in invariant (English)
						// form, and two-digit year, separated by hyphens.
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.ConfirmationDate = DateTime.ParseExact(Child.InnerText, "dd-MMM-yy", CultureInfo.InvariantCulture);
					}
					else if (Child.Name == "SELLER_TIN") res.SellerTIN = Child.InnerText;
					else if (Child.Name == "SELLER_NAME") res.SellerName = Child.InnerText;
					else if (Child.Name == "CATEGORY")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.Category = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "ORIGIN_TYPE")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.OriginType = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "ORIGIN_TEXT") res.OriginText = Child.InnerText;
					else if (Child.Name == "BUYER_S_USER_ID") res.Buyer_s_User_Id = int.Parse(Child.InnerText);
					else if (Child.Name == "TOTAL_QUANTITY")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.TotalQTY = decimal.Parse(Child.InnerText, CultureInfo.InvariantCulture);
					}
					else if (Child.Name == "TRANSPORTER_TIN") res.TransporterTIN = Child.InnerText;
					else if (Child.Name == "WOOD_LABELS") res.WoodLabels = Child.InnerText;
					else if (Child.Name == "CUST_STATUS")
					{
						if (!string.IsNullOrWhiteSpace(Child.InnerText))
							res.CustStatus = int.Parse(Child.InnerText);
					}
					else if (Child.Name == "CUST_NAME") res.CustName = Child.InnerText;
				}
			}
			else if ((node.Name == "RESULT") && (node.ChildNodes[0].Name == "STATUS") && (node.ChildNodes[0].InnerText == "-100"))
				throw new ASException(Resources.RSLoginFailed);
			// A login failure throws inside this helper. The catch in LoadWayBillByID or
			// LoadWayBillByNumber then rethrows it as an ASException that carries the same
			// message.
			return res;
		}

		/// <summary>
		/// Saves the WayBill given to the eWayBills service
		/// </summary>
		/// <param name="WayBill"></param>
		/// <returns></returns>
		public WayBillSaveResult SaveWayBill(WayBill WayBill)
		{
			try
			{
				GetUserIdentity();
				// The waybill is serialized before the call. A null WayBill passed in fails here
				// with a NullReferenceException, which the handler then turns into an ASException.
				XmlElement Request = StoreWayBillToXML(WayBill);
				XmlElement Result = InnerClient.save_waybill(User, Password, Request);
				WayBillSaveResult res = new WayBillSaveResult();
				// The save reply is a RESULT element holding STATUS, ID, WAYBILL_NUMBER and an
				// optional GOODS_LIST. In that list, each line carries an ERROR code next to the
				// echoed goods fields.
				if ((Result.HasChildNodes) && (Result.Name == "RESULT"))
				{
					foreach (XmlNode Child in Result.ChildNodes)
					{
						// A reply without a STATUS element leaves Status at its default. If that
						// default is 0, the message lookup below is skipped.
						if (Child.Name == "STATUS") res.Status = int.Parse(Child.InnerText);
						else if (Child.Name == "ID") res.Id = int.Parse(Child.InnerText);
						else if (Child.Name == "WAYBILL_NUMBER") res.WayBillNumber = Child.InnerText;
						else if (Child.Name == "GOODS_LIST")
						{
							// Each returned goods line becomes a GoodWithError, so the caller can
							// see which line the service rejected and with which code.
							res.Goods = new List<GoodWithError>();
							foreach (XmlElement item in Child.ChildNodes)
							{
								if (item.Name == "GOODS")
								{
									GoodWithError good = new GoodWithError();
									foreach (XmlElement Field in item.ChildNodes)
									{
										if (Field.Name == "ID")
											good.Id = long.Parse(Field.InnerText);
										else if (Field.Name == "W_NAME")
											good.Name = Field.InnerText;
										else if (Field.Name == "ERROR")
											good.Error = int.Parse(Field.InnerText);
										else if (Field.Name == "UNIT_ID")
											good.UnitId = int.Parse(Field.InnerText);
										else if (Field.Name == "UNIT_TXT")
											good.UnitText = Field.InnerText;
										else if (Field.Name == "QUANTITY")
											good.Quantity = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
										else if (Field.Name == "PRICE")
											good.Price = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
										else if (Field.Name == "STATUS")
											good.Status = int.Parse(Field.InnerText);
										else if (Field.Name == "AMOUNT")
											good.Amount = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
										else if (Field.Name == "BAR_CODE")
											good.BarCode = Field.InnerText;
										else if (Field.Name == "QUANTITY_EXT")
											good.QuantityExt = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
										else if (Field.Name == "A_ID")
										{
											if (!string.IsNullOrWhiteSpace(Field.InnerText))
												good.ExciseId = int.Parse(Field.InnerText);
										}
										else if (Field.Name == "VAT_TYPE")
										{
											if (!string.IsNullOrWhiteSpace(Field.InnerText))
												good.VATType = int.Parse(Field.InnerText);
										}
										else if ((Field.Name == "QUANTITY_F") && !string.IsNullOrWhiteSpace(Field.InnerText))
											good.QuantityF = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
									}
									res.Goods.Add(good);
								}
							}
						}
					}
				}

				// If an error occurs, populate the error message from the ErrorCode text using the Status value
				if (res.Status != 0)
				{
					// ErrorsDictionary is static, so the lock serializes the one-time fill across
					// all client instances and threads.
					lock (ErrorsDictionary)
					{
						// The table is loaded only while it is empty. It is never refreshed
						// afterwards, and an empty reply leaves it empty, so the next failed save
						// tries again.
						if (ErrorsDictionary.Count == 0)
						{
							// This runs with the current client's credentials. If GetErrorCodes
							// throws, the exception escapes SaveWayBill even though save_waybill
							// has already returned.
							List<ErrorCode> ErrorCodes = GetErrorCodes();
							foreach (ErrorCode errCode in ErrorCodes)
								if (!ErrorsDictionary.ContainsKey(errCode.Id)) ErrorsDictionary.Add(errCode.Id, errCode);
						}
					}
					// For example, a status of -5 that is not in the table produces the message "
					// Unknown error. Status = -5", with a leading space.
					if (ErrorsDictionary.ContainsKey(res.Status))
						res.ErrorMessage = ErrorsDictionary[res.Status].Text;
					else
						res.ErrorMessage = " Unknown error. Status = " + Convert.ToString(res.Status);
				}

				return res;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// This method prepares XML to be saved as WayBill. XML structure should be declared in the method
		/// </summary>
		/// <param name="WayBill"></param>
		/// <returns></returns>
		public XmlElement StoreWayBillToXML(WayBill WayBill)
		{
			// Builds a stand-alone XmlDocument and returns its root element, which the generated
			// client sends as the request body.
			XmlDocument Document = new XmlDocument();
			// The template fixes SUB_WAYBILLS as the first child and GOODS_LIST as the second. The
			// next two lines depend on that order, so both lists must stay in the template.
			Document.LoadXml("<WAYBILL><SUB_WAYBILLS></SUB_WAYBILLS><GOODS_LIST></GOODS_LIST></WAYBILL>");
			// Scalar elements are appended after this point, so they follow the two list elements
			// in the output.
			XmlNode SubWayBillsList = Document.DocumentElement.ChildNodes[0];
			XmlNode GoodsList = Document.DocumentElement.ChildNodes[1];

			if (WayBill.SubWayBills != null)
				foreach (SubWayBill swb in WayBill.SubWayBills)
				{
					// Each sub-waybill contributes only its ID and WAYBILL_NUMBER. Its other
					// properties are not written.
					XmlElement SubWayBill = Document.CreateElement("SUB_WAYBILL");
					XmlElement element = Document.CreateElement("ID");
					element.InnerXml = swb.Id.ToString();
					SubWayBill.AppendChild(element);
					element = Document.CreateElement("WAYBILL_NUMBER");
					element.InnerXml = swb.WayBillNumber;
					SubWayBill.AppendChild(element);
					SubWayBillsList.AppendChild(SubWayBill);
				}

			if (WayBill.Goods != null)
				foreach (Good good in WayBill.Goods)
				{
					XmlElement Good = Document.CreateElement("GOODS");
					XmlElement element = Document.CreateElement("ID");
					element.InnerXml = good.Id.ToString();
					Good.AppendChild(element);
					element = Document.CreateElement("W_NAME");
					// Free-text fields such as names, addresses and comments are set through
					// InnerText, which escapes characters like & and <. InnerXml would parse them
					// as markup.
					element.InnerText = good.Name;
					Good.AppendChild(element);
					element = Document.CreateElement("UNIT_ID");
					element.InnerXml = good.UnitId.ToString();
					Good.AppendChild(element);
					element = Document.CreateElement("UNIT_TXT");
					element.InnerText = good.UnitText;
					Good.AppendChild(element);
					element = Document.CreateElement("QUANTITY");
					// Decimal values use the invariant culture, so a quantity of 1.5 is written
					// as "1.5" whatever the machine culture; integer values use ToString without
					// a culture.
					element.InnerXml = good.Quantity.ToString(CultureInfo.InvariantCulture);
					Good.AppendChild(element);
					element = Document.CreateElement("PRICE");
					// A zero price is written as 0.000001 rather than 0. Any other price is
					// written in invariant form.
					if (good.Price != 0) element.InnerXml = good.Price.ToString(CultureInfo.InvariantCulture);
					else element.InnerXml = "0.000001";
					Good.AppendChild(element);
					element = Document.CreateElement("STATUS");
					element.InnerXml = good.Status.ToString();
					Good.AppendChild(element);
					element = Document.CreateElement("AMOUNT");
					element.InnerXml = good.Amount.ToString(CultureInfo.InvariantCulture);
					Good.AppendChild(element);
					element = Document.CreateElement("BAR_CODE");
					element.InnerText = good.BarCode;
					Good.AppendChild(element);
					element = Document.CreateElement("A_ID");
					element.InnerXml = good.ExciseId.ToString();
					Good.AppendChild(element);
					element = Document.CreateElement("VAT_TYPE");
					element.InnerXml = good.VATType.ToString();
					Good.AppendChild(element);
					element = Document.CreateElement("QUANTITY_EXT");
					element.InnerXml = good.QuantityExt.ToString(CultureInfo.InvariantCulture);
					Good.AppendChild(element);
					GoodsList.AppendChild(Good);
				}

			// Top-level fields follow both lists, in a fixed sequence that starts with ID and TYPE
			// and ends with COMMENT.
			XmlElement Element = Document.CreateElement("ID");
			Element.InnerXml = WayBill.Id.ToString();
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("TYPE");
			Element.InnerXml = WayBill.Type.ToString();
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("BUYER_TIN");
			Element.InnerText = WayBill.BuyerTIN;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("BUYER_NAME");
			Element.InnerText = WayBill.BuyerName;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("CHEK_BUYER_TIN");
			// Booleans are sent as "1" or "0". ParseWayBill reads the same fields back as true
			// only for "1".
			Element.InnerXml = WayBill.CheckBuyerTIN ? "1" : "0";
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("START_ADDRESS");
			Element.InnerText = WayBill.StartAddress;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("END_ADDRESS");
			Element.InnerText = WayBill.EndAddress;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("DRIVER_TIN");
			Element.InnerText = WayBill.DriverTIN;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("DRIVER_NAME");
			Element.InnerText = WayBill.DriverName;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("CHEK_DRIVER_TIN");
			Element.InnerXml = WayBill.CheckDriverTIN ? "1" : "0";
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("TRANSPORT_COAST");
			Element.InnerXml = WayBill.TransportCost.ToString(CultureInfo.InvariantCulture);
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("RECEPTION_INFO");
			Element.InnerText = WayBill.ReceptionInfo;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("RECEIVER_INFO");
			Element.InnerText = WayBill.ReceiverInfo;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("DELIVERY_DATE");
			// A missing delivery date is sent as an empty element rather than being left out.
			// BEGIN_DATE below uses the same rule.
			if (WayBill.DeliveryDate.HasValue)
				Element.InnerXml = WayBill.DeliveryDate.Value.ToString("yyyy-MM-ddTHH:mm:ss");
			else
				Element.InnerXml = "";
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("STATUS");
			Element.InnerXml = WayBill.Status.ToString();
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("SELER_UN_ID");
			Element.InnerXml = WayBill.SellerUnId.ToString();
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("PAR_ID");
			// A parent invoice id of 0 is written as empty text. ParseWayBill skips a blank PAR_ID
			// in the same way, so the value survives a round trip.
			if (WayBill.ParentInvoiceId != 0)
				Element.InnerXml = WayBill.ParentInvoiceId.ToString();
			else
				Element.InnerXml = "";
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("CAR_NUMBER");
			Element.InnerText = WayBill.CarNumber;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("BEGIN_DATE");
			if (WayBill.BeginDate.HasValue)
				Element.InnerXml = WayBill.BeginDate.Value.ToString("yyyy-MM-ddTHH:mm:ss");
			else
				Element.InnerXml = "";
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("TRAN_COST_PAYER");
			Element.InnerXml = WayBill.TransportCostPayer.ToString();
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("TRANS_ID");
			Element.InnerXml = WayBill.TransportType.ToString();
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("TRANS_TXT");
			Element.InnerText = WayBill.TransportText;
			Document.DocumentElement.AppendChild(Element);
			Element = Document.CreateElement("COMMENT");
			Element.InnerText = WayBill.Comment;
			Document.DocumentElement.AppendChild(Element);

			// Only the fields shown above are written. Read-only values such as FULL_AMOUNT,
			// SELLER_TIN, CLOSE_DATE and WOOD_DOCS_LIST are not part of the request.
			return Document.DocumentElement;
		}

		/// <summary>
		/// Creates the invoice on the eWayBills service from an existing WayBill
		/// </summary>
		/// <param name="WayBillId"></param>
		/// <returns></returns>
		public int CreateInvoiceFromWayBill(int WayBillId)
		{
			try
			{
				GetUserIdentity();
				int InvoiceId;
				// Passing 0 as the invoice id asks save_invoice to create a new invoice, whose id
				// comes back through the out parameter. Statuses other than -100 are not
				// inspected.
				int Status = InnerClient.save_invoice(User, Password, WayBillId, 0, out InvoiceId);
				if (Status == -100) throw new ASException(Resources.RSLoginFailed);
				// The new invoice id is returned, not the status. A ReferWayBillToInvoice call
				// returns the status instead.
				return InvoiceId;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return -1;
			}
		}

		/// <summary>
		/// Refers the WayBill to an invoice existing on the eWayBills service
		/// </summary>
		/// <param name="WayBillId"></param>
		/// <param name="InvoceId"></param>
		/// <returns></returns>
		public int ReferWayBillToInvoice(int WayBillId, int InvoceId)
		{
			try
			{
				GetUserIdentity();
				int NewInvoiceId;
				// A nonzero invoice id links the waybill to that existing invoice. The out id
				// filled by the service is discarded.
				int Status = InnerClient.save_invoice(User, Password, WayBillId, InvoceId, out NewInvoiceId);
				if (Status == -100) throw new ASException(Resources.RSLoginFailed);
				// Returns the raw status so the caller can interpret it. Only -100 is turned into
				// an exception here.
				return Status;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return -1;
			}
		}

		/// <summary>
		/// Close the WayBill, the ID of which is given 
		/// </summary>
		/// <param name="WayBillID"></param>
		/// <returns></returns>
		public int CloseWayBillByID(int WayBillID)
		{
			try
			{
				GetUserIdentity();
				// -1 and -100 are raised as exceptions. Any other status is returned unchanged.
				int Status = InnerClient.close_waybill(User, Password, WayBillID);
				if (Status == -1) throw new ASException(Resources.RSUnknownError);
				if (Status == -100) throw new ASException(Resources.RSLoginFailed);
				return Status;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return -1;
			}
		}

		/// <summary>
		/// Close the WayBill, the ID of which is given, and set the delivery date 
		/// </summary>
		/// <param name="WayBillID"></param>
		/// <returns></returns>
		public int CloseWayBillByID(int WayBillID, DateTime DeliveryDate)
		{
			try
			{
				GetUserIdentity();
				// Same status handling as the single-argument overload. This variant passes the
				// delivery date before the waybill id.
				int Status = InnerClient.close_waybill_vd(User, Password, DeliveryDate, WayBillID);
				if (Status == -1) throw new ASException(Resources.RSUnknownError);
				if (Status == -100) throw new ASException(Resources.RSLoginFailed);
				return Status;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return -1;
			}
		}

		/// <summary>
		/// Returns the list of WayBills received by a buyer fitting the request parameters provided
		/// </summary>
		/// <param name="request"></param>
		/// <returns></returns>
		public List<BuyerWayBillsResponseRow> GetBuyerWayBills(BuyerWayBillsRequest request)
		{
			try
			{
				GetUserIdentity();
				DateTime? dt = null;

				// Mirrors GetWaybills from the receiving side: the filter takes a SellerTIN in
				// place of a BuyerTIN, and rows also carry SELLER_NAME and SELLER_TIN.
				XmlElement WayBills = InnerClient.get_buyer_waybills(User, Password, request.TypesToString(), request.SellerTIN, request.StatusesToString()
							, request.CarNumber, request.BeginDateStart, request.BeginDateEnd, request.CreateDateStart, request.CreateDateEnd
							, request.DriverTIN, request.DeliveryDateStart, request.DeliveryDateEnd, request.FullAmount, request.WayBillNumber
							, request.CloseDateStart, request.CloseDateEnd, request.UserIdsToString(), request.Comment);
				List<BuyerWayBillsResponseRow> wbs = new List<BuyerWayBillsResponseRow>();
				// The row parsing repeats GetWaybills, field for field, with two differences: the
				// added seller fields, and SELLER_ST read where GetWaybills reads BUYER_ST.
				if ((WayBills.HasChildNodes) && (WayBills.Name == "WAYBILL_LIST"))
				{
					foreach (XmlNode Child in WayBills.ChildNodes)
					{
						BuyerWayBillsResponseRow wb = new BuyerWayBillsResponseRow();
						if (Child.Name == "WAYBILL")
						{
							foreach (XmlElement Field in Child.ChildNodes)
							{
								if (Field.Name == "ID")
								{
									// As in GetWaybills, an id of 0 leaves WayBillID unset.
									wb.Id = int.Parse(Field.InnerText);
									if (wb.Id != 0)
										wb.WayBillID = wb.Id.ToString();
								}
								else if (Field.Name == "TYPE")
									wb.Type = int.Parse(Field.InnerText);
								else if (Field.Name == "CREATE_DATE")
									wb.CreateDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
								else if (Field.Name == "BUYER_NAME")
									wb.BuyerName = Field.InnerText;
								else if (Field.Name == "BUYER_TIN")
									wb.BuyerTIN = Field.InnerText;
								else if (Field.Name == "SELLER_NAME")
									wb.SellerName = Field.InnerText;
								else if (Field.Name == "SELLER_TIN")
									wb.SellerTIN = Field.InnerText;
								else if (Field.Name == "START_ADDRESS")
									wb.StartAddress = Field.InnerText;
								else if (Field.Name == "END_ADDRESS")
									wb.EndAddress = Field.InnerText;
								else if (Field.Name == "DRIVER_TIN")
									wb.DriverTIN = Field.InnerText;
								else if (Field.Name == "DRIVER_NAME")
									wb.DriverName = Field.InnerText;
								else if (Field.Name == "TRANSPORT_COAST")
									wb.TransportCost = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
								else if (Field.Name == "RECEPTION_INFO")
									wb.ReceptionInfo = Field.InnerText;
								else if (Field.Name == "RECEIVER_INFO")
									wb.ReceiverInfo = Field.InnerText;
								else if (Field.Name == "DELIVERY_DATE")
								{
									dt = string.IsNullOrWhiteSpace(Field.InnerText) ? (DateTime?)null : DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
									if (dt.HasValue)
										wb.DeliveryDate = dt;
								}
								else if (Field.Name == "STATUS")
									wb.Status = int.Parse(Field.InnerText);
								else if (Field.Name == "ACTIVATE_DATE")
									wb.ActivateDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
								else if (Field.Name == "PAR_ID")
								{
									wb.ParentInvoiceId = int.Parse(Field.InnerText);
									if (wb.ParentInvoiceId != 0)
										wb.ParentInvoiceIDStr = wb.ParentInvoiceId.ToString();
								}
								else if (Field.Name == "INVOICE_ID")
								{
									wb.InvoiceId = int.Parse(Field.InnerText);
									if (wb.InvoiceId != 0)
										wb.InvoiceIDStr = wb.InvoiceId.ToString();
								}
								else if (Field.Name == "FULL_AMOUNT")
									wb.FullAmount = decimal.Parse(Field.InnerText, CultureInfo.InvariantCulture);
								else if (Field.Name == "CAR_NUMBER")
									wb.CarNumber = Field.InnerText;
								else if (Field.Name == "WAYBILL_NUMBER")
									wb.WayBillNumber = Field.InnerText;
								else if (Field.Name == "CLOSE_DATE")
								{
									dt = string.IsNullOrWhiteSpace(Field.InnerText) ? (DateTime?)null : DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
									if (dt.HasValue)
										wb.CloseDate = dt;
								}
								else if (Field.Name == "S_USER_ID")
								{
									// UserIDStr is set even for a zero id, matching GetWaybills.
									wb.UserId = int.Parse(Field.InnerText);
									wb.UserIDStr = wb.UserId.ToString();
								}
								else if (Field.Name == "BEGIN_DATE")
									wb.BeginDate = DateTime.ParseExact(Field.InnerText, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
								else if (Field.Name == "WAYBILL_COMMENT")
									wb.Comment = Field.InnerText;
								else if (Field.Name == "IS_CONFIRMED")
									wb.IsConfirmed = Field.InnerText != "0";
								else if (Field.Name == "IS_CORRECTED")
									wb.IsCorrected = Field.InnerText != "0";
								else if (Field.Name == "SELLER_ST")
									wb.SellerSt = Field.InnerText;
							}
							wbs.Add(wb);
						}
					}
				}
				else if ((WayBills.Name == "RESULT") && (WayBills.ChildNodes[0].Name == "STATUS") &&
						(WayBills.ChildNodes[0].InnerText == "-100"))
					throw new ASException(Resources.RSLoginFailed);
				return wbs;
			}
			catch (Exception ex)
			{
				eWayBillsClientErrorHandler(ex);
				return null;
			}
		}

		#endregion

		/// <summary>
		/// Every wrapper's catch block ends here. The method throws in both branches, so it never
		/// returns normally.
		/// </summary>
		private void eWayBillsClientErrorHandler(Exception ex)
		{
			// An unreachable endpoint is reported with a fixed resource message instead of the
			// transport's own text.
			if (ex is EndpointNotFoundException)
			{
				throw new ASException(QuataVik.Core.Resources.IBEndpointNotFound);
			}
			// Only the message is carried into the new ASException. An ASException thrown inside a
			// wrapper, such as a login failure, therefore reaches the caller with its text
			// unchanged.
			throw new ASException(ex.Message);
		}

		/// <summary>
		/// Shared by all instances and filled by whichever client first saves a waybill with a
		/// nonzero status. It maps a status code to its ErrorCode entry.
		/// </summary>
		private static Dictionary<int, ErrorCode> ErrorsDictionary = new Dictionary<int, ErrorCode>();
	}
}
