/*
 * Enumerates the two modules, AR and AP, numbered 0 and 1.
 */
namespace NorreLio.Integration
{
    internal enum Module
    {
        AR,
        AP
    }
}
