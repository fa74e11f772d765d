/*
 * Holds one part-in-bin record as plain settable properties with no logic of its own. It carries
 * text fields for part, user, bin, location and document, decimal quantities, boolean flags and
 * integer ids. Every property except SerialNumbers has a DataMember attribute with IsRequired set
 * to false.
 */
using System.Runtime.Serialization;
using NorreLio.Classes;

namespace NorreLio.Integration.Inv
{
    class InvBinExt
    {
        /// <summary>
        /// IsRequired = false lets data contract deserialization accept input that omits this
        /// member, leaving the property at its default: null for strings, 0 for numbers and false
        /// for flags.
        /// </summary>
        [DataMemberAttribute(IsRequired = false)]
        public string strPartNumber { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public string strDesc { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public string strUserName { get; set; }

        /// <summary>
        /// lngBinId is a long, whereas intRowId and intItemType are int, so only this id can hold
        /// values beyond the int range.
        /// </summary>
        [DataMemberAttribute(IsRequired = false)]
        public long lngBinId { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public string strBinCode { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public string strLocName { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public string strDescription { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public decimal decAvail { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public decimal decAlloc { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public decimal decOnHand { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public decimal decMaximumQty { get; set; }

        /// <summary>
        /// Like the other bool properties, this stays false when it is never set or is omitted from
        /// deserialized input.
        /// </summary>
        [DataMemberAttribute(IsRequired = false)]
        public bool bitAllowed { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool bitDefault { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public decimal decIssueQty { get; set; }

        /// <summary>
        /// This is the only property with no DataMember attribute; its type comes from
        /// NorreLio.Classes.
        /// </summary>
        public clSerialNumbers SerialNumbers { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public int intRowId { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public string strDocId { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool IsAllowEditing { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public int intItemType { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool bitInactive { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool bitPickingBin { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool bitReceivingBin { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool bitStockingBin { get; set; }

        [DataMemberAttribute(IsRequired = false)]
        public bool bitProductionBin { get; set; }
    }
}
