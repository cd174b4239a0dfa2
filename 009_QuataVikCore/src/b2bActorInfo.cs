/*
 * Holds a b2b party's identity and bank details, either as empty strings or copied field by field
 * from a WayBillActorInfo, with AdditionalInfo taken from AdditionalData.
 */
using System;
using QuataVik.b2b;

namespace QuataVik.Core
{
  public class b2bActorInfo
  {
    public Int32 ActorId { get; set; }
    public String TIN { get; set; }
    public String Passport { get; set; }
    public String LegalName { get; set; }
    public String LegalAddress { get; set; }
    public String BankName { get; set; }
    public String BankAccount { get; set; }
    public String AdditionalInfo { get; set; }

    public b2bActorInfo()
    {
      ActorId = 0;
      TIN = "";
      Passport = "";
      LegalName = "";
      LegalAddress = "";
      BankName = "";
      BankAccount = "";
      AdditionalInfo = "";
    }

    public b2bActorInfo(WayBillActorInfo actorInfo)
    {
      // actorInfo is dereferenced directly, so a null argument throws NullReferenceException.
      ActorId = actorInfo.ActorId;
      TIN = actorInfo.TIN;
      Passport = actorInfo.Passport;
      LegalName = actorInfo.LegalName;
      LegalAddress = actorInfo.LegalAddress;
      BankName = actorInfo.BankName;
      BankAccount = actorInfo.BankAccount;
      AdditionalInfo = actorInfo.AdditionalData;
    }
  }
}
