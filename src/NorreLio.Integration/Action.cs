using System;

namespace NorreLio.Integration
{
    /// <summary>
    /// Selects the statement that Save runs. Add, New and Save are other names for Insert, and Edit
    /// for Update: callers pass one name and the Save methods test the other.
    /// </summary>
    internal enum Action
    {
        Insert = 0,
        Update = 1,
        Add = Insert,
        New = Insert,
        Save = Insert,
        Edit = Update
    }

    internal enum DocumentTypes
    {
        SFHQ = 0,
        SQ = 1,
        SO = 2,
        SI = 3,
        CN = 4,
        PQ = 5,
        PO = 6,
        PI = 7,
        DN = 8,
        CR = 9,
        RC = 10,
        JE = 11,
        DP = 12,
        RFQ = 13,
        PS = 14,
        GV = 15,
        PY = 16,
        SP = 17
    }

    internal enum DeliveryMethods
    {
        PRINT,
        EMAIL,
        POST
    }

    /// <summary>
    /// The member values are not consecutive. ENT is 3 and PRE is 9, and they have to match the
    /// stored values.
    /// </summary>
    public enum DatabaseEdition
    {
        IND,
        BUS,
        ENT = 3,
        PRE = 9
    }

    /// <summary>
    /// Common reads Update_1 or Update_2 from tblVersion. GoldMaster is Update_1 (its refusal names
    /// Update 1); the other members are older releases that Common never reads.
    /// </summary>
    public enum Release
    {
        Update_1,
        Update_2,
        GoldMaster = Update_1,
        Compact = 2,
        Debug,
        ESK,
        Evolution_6,
        Version_5
    }

    internal enum JournalUpdateMethod
    {
        DETAIL,
        SUMMARY
    }
}
