/*
 * Defines the shared enums of the API client. Each member's EnumMember value repeats its name, and
 * a serializer that honours EnumMember writes that text when it writes the enum as a string. Of
 * all these enums, AccessLevel alone is marked [Flags].
 */
using System;
using System.Runtime.Serialization;

namespace QuataVik.b2b.V2
{
    /// <summary>
    /// Represents database entity states
    /// </summary>
    public enum StateEnum
    {
        /// <summary>
        /// The explicit values are powers of two, so New is 4 and Pending is 16, although the type
        /// is not marked [Flags].
        /// </summary>
        [EnumMember(Value = "Undefined")]
        Undefined = 0,
        [EnumMember(Value = "Proposed")]
        Proposed = 1,
        [EnumMember(Value = "Base")]
        Base = 2,
        [EnumMember(Value = "New")]
        New = 4,
        [EnumMember(Value = "Closed")]
        Closed = 8,
        [EnumMember(Value = "Pending")]
        Pending = 16
    }
    /// <summary>
    /// Represents database entity states
    /// </summary>
    public enum AppStateEnum
    {
        /// <summary>
        /// ChangeSuggestionState sends this type. Its numbers follow the same 0, 1, 2, 4, 8, 16
        /// steps as StateEnum.
        /// </summary>
        [EnumMember(Value = "Undefined")]
        Undefined = 0,
        [EnumMember(Value = "Proposed")]
        Proposed = 1,
        [EnumMember(Value = "Sent")]
        Sent = 2,
        [EnumMember(Value = "Confirmed")]
        Confirmed = 4,
        [EnumMember(Value = "Rejected")]
        Rejected = 8,
        [EnumMember(Value = "Pending")]
        Pending = 16
    }
    public enum DayType
    {
        /// <summary>
        /// Only Undefined has an explicit value; the others count up from it, so Holiday is 1 and
        /// WorkHoliday is 4.
        /// </summary>
        [EnumMember(Value = "Undefined")]
        Undefined = 0,
        [EnumMember(Value = "Holiday")]
        Holiday,
        [EnumMember(Value = "PreHoliday")]
        PreHoliday,
        [EnumMember(Value = "Workday")]
        Workday,
        [EnumMember(Value = "WorkHoliday")]
        WorkHoliday
    }
    public enum SuggestionStatus
    {
        /// <summary>
        /// With no explicit values, Info is 0, which is also what an unset field holds, and Auto is
        /// 3.
        /// </summary>
        [EnumMember(Value = "Info")]
        Info,
        [EnumMember(Value = "Warning")]
        Warning,
        [EnumMember(Value = "Critical")]
        Critical,
        [EnumMember(Value = "Auto")]
        Auto
    }
    /// <summary>
    /// Represents supported coutries
    /// </summary>
    public enum CountryEnum
    {
        /// <summary>
        /// AM is 0 and GE is 1, and their EnumMember texts are the same two-letter codes.
        /// </summary>
        [EnumMember(Value = "AM")]
        AM,
        [EnumMember(Value = "GE")]
        GE
    }

    /// <summary>
    /// Indicate a read/write (in several combinations) of the data entity that is described.
    /// </summary>
    [Flags]
    public enum AccessLevel
    {
        /// <summary>
        /// Members combine with |, so Public | Private is 5. No member has the value 0, so
        /// default(AccessLevel) matches none of them.
        /// </summary>
        Public = 1,
        Protected = 2,
        Private =  4
    }
 }
