/*
 * Enumerates three vendor kinds: INVENTORY, EXPENSE and NONE, numbered 0 to 2.
 */
namespace NorreLio.Integration
{
    internal enum VendorType
    {
        INVENTORY,
        EXPENSE,
        NONE
    }
}
