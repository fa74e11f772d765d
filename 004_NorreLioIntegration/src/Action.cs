using System;

namespace NorreLio.Integration
{
    /// <summary>
    /// Selects the statement that Save runs.
    /// </summary>
    internal enum Action
    {
        Insert = 0,
        Update = 1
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
        EMAIL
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

    public enum Release
    {
        Update_1,
        Update_2
    }

    internal enum JournalUpdateMethod
    {
        DETAIL,
        SUMMARY
    }
}
