/*
 * Enumerates three line types with explicit values: ITEM 1, SERVICE 4, JOURNAL 5.
 */
namespace NorreLio.Integration
{
    internal enum ItemTypes
    {
        ITEM = 1,
        SERVICE = 4,
        JOURNAL = 5
    }
}
