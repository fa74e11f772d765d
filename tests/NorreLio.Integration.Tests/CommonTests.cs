/*
 * Tests the static Common helpers and the public licence gate, partly against stored settings and
 * partly against TestCompany databases that each test disposes in a using block. Several checks
 * write state that Common keeps between calls, then read it back through static properties. That
 * state is DatabaseVersion, Edition, Release, LastIDs and CompanyOptions. Because of this, each
 * assertion depends on the call made just before it. Rows are changed with company.Execute before
 * the code under test runs, and that code reads them when it is called or, for Open, when it
 * loads.
 */
using System;
using System.Data.SqlClient;
using System.Xml;
using NorreLio.Integration.Configuration;
using Xunit;

namespace NorreLio.Integration.Tests
{
    public class CommonTests
    {
        [Fact]
        public void PublicCallAnswersUnlicensed()
        {
            // A GUID in "N" format adds 32 hex digits with no hyphens, so the name cannot clash
            // with a setting that is already stored.
            string name = "Gate " + Guid.NewGuid().ToString("N");
            Settings settings = new Settings(Settings.ObberenApplication.Integration);
            settings.Add(new Setting(name) { ServerName = "127.0.0.1", DatabaseName = "Gate", InstallationKey = "ANY-KEY", Active = true });
            // The setting is saved before GetVendors runs, because the enquiry receives only the
            // setting's name.
            settings.SaveSettings();
            try
            {
                // The licence stand-in refuses the key.
                XmlDocument reply = new XmlDocument();
                reply.LoadXml(new Enquiries().GetVendors(name));
                Assert.Equal("unlicensed", reply.DocumentElement.Name);
                Assert.Contains("not licensed", reply.DocumentElement.InnerText);

                // A setting that does not exist is not licensed either.
                reply.LoadXml(new Enquiries().GetVendors(name + " missing"));
                Assert.Equal("unlicensed", reply.DocumentElement.Name);
                Assert.Contains("could not be found", reply.DocumentElement.InnerText);
            }
            finally
            {
                // Removing and saving again in finally keeps a failed assertion from leaving this
                // setting behind.
                settings.Remove(name);
                settings.SaveSettings();
            }
        }

        [Fact]
        public void CompatibilityFollowsTblVersion()
        {
            using (TestCompany company = new TestCompany())
            {
                string xml;
                // Each check reads the row tblVersion holds at that moment and stores version,
                // edition and release in Common's static properties. Here edition 9 reads as PRE
                // and release 1 reads as Update_2.
                company.Execute("update tblVersion set intVersion = 1435, intEdition = 9, intRelease = 1");
                Assert.True(Common.CheckAPICompatibility(company.Connection, out xml));
                Assert.Equal(1435, Common.DatabaseVersion);
                Assert.Equal(DatabaseEdition.PRE, Common.Edition);
                Assert.Equal(Release.Update_2, Common.Release);

                // Release 0 reads as Update_1, so the stored release maps one step up. Edition 3
                // reads as ENT.
                company.Execute("update tblVersion set intEdition = 3, intRelease = 0");
                Assert.True(Common.CheckAPICompatibility(company.Connection, out xml));
                Assert.Equal(DatabaseEdition.ENT, Common.Edition);
                Assert.Equal(Release.Update_1, Common.Release);

                // Only the edition changes, so release stays 0 from the step before. Edition 5
                // alone makes the check fail and return the incompatible XML through the out
                // parameter.
                company.Execute("update tblVersion set intEdition = 5");
                Assert.False(Common.CheckAPICompatibility(company.Connection, out xml));
                Assert.Contains("<incompatible>", xml);

                // Edition 3 was accepted above, so release 2 is what fails here.
                company.Execute("update tblVersion set intEdition = 3, intRelease = 2");
                Assert.False(Common.CheckAPICompatibility(company.Connection, out xml));
                Assert.Contains("<incompatible>", xml);

                // With no row left, the check still answers incompatible through the out text
                // rather than throwing.
                company.Execute("delete from tblVersion");
                Assert.False(Common.CheckAPICompatibility(company.Connection, out xml));
                Assert.Contains("<incompatible>", xml);
            }
        }

        [Fact]
        public void OpeningTheCompanyLoadsLastNumbersAndOptions()
        {
            using (TestCompany company = new TestCompany())
            {
                // These stored numbers are the last ones used. They must be written before Open,
                // which loads them together with tblCoOpts.
                company.Execute("update tblLastIDs set lngInvNumber = 41, lngPONumber = 7");
                company.Execute("update tblCoOpts set intARCodeConSeg2CharCount = 4, strNotes_SI = 'Terms apply'");
                company.Open();

                long used;
                // The next number is the stored one plus one, zero-padded to nine digits behind
                // the type's prefix. For example, 41 gives IN-000000042 for SI and 7 gives
                // PO-000000008 for PO.
                Assert.Equal("IN-000000042", Common.LastIDs.GenerateDocumentNumber(DocumentTypes.SI, out used));
                Assert.Equal("PO-000000008", Common.LastIDs.GenerateDocumentNumber(DocumentTypes.PO, out used));
                Assert.Equal(4, Common.CompanyOptions.ARCodeConSeg2CharCount);
                Assert.Equal("Terms apply", Common.CompanyOptions.Notes_SI);
            }
        }

        [Fact]
        public void BooleanValuesFromXmlText()
        {
            // Matching ignores case and the spaces around " 1 ".
            foreach (string text in new[] { "true", "True", "YES", "y", "1", " 1 " })
            {
                Assert.True(Common.GetBooleanValue(text), text);
            }

            foreach (string text in new[] { "false", "No", "n", "0" })
            {
                // Passing true as the default proves these texts are read as false rather than
                // falling back to the default.
                Assert.False(Common.GetBooleanValue(text, true), text);
            }

            // Empty text and unrecognised text return the default, which is false when none is
            // given. Null with no default is also false.
            Assert.True(Common.GetBooleanValue("", true));
            Assert.False(Common.GetBooleanValue(null));
            Assert.True(Common.GetBooleanValue("maybe", true));
            Assert.False(Common.GetBooleanValue("maybe"));
        }

        [Fact]
        public void BareAmpersandsAreEscapedAndEntitiesKept()
        {
            // The outer spaces are trimmed, and only the bare ampersand is escaped. &amp;, &#38;,
            // &lt; and &gt; are already entities and pass through unchanged, so loading the result
            // decodes each one exactly once.
            string cleaned = Common.ReplaceUnwantedCharacters("  <vendors><vendor><name>Smith & Sons &amp; Co &#38; &lt;1&gt;</name></vendor></vendors> ");
            Assert.Equal("<vendors><vendor><name>Smith &amp; Sons &amp; Co &#38; &lt;1&gt;</name></vendor></vendors>", cleaned);
            XmlDocument xml = new XmlDocument();
            xml.LoadXml(cleaned);
            Assert.Equal("Smith & Sons & Co & <1>", xml.InnerText);

            // Null input and whitespace-only input both come back as an empty string rather than
            // null.
            Assert.Equal(string.Empty, Common.ReplaceUnwantedCharacters(null));
            Assert.Equal(string.Empty, Common.ReplaceUnwantedCharacters("  "));
        }

        [Fact]
        public void NumbersFollowTheFirstCharactersOfNameConvention()
        {
            using (TestCompany company = new TestCompany())
            {
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;
                // Only names made of the prefix followed by digits of the segment-2 width count.
                // With width 3, BLU001 and BLU007 qualify, BLUE12 has a letter and BLU12 has two
                // digits. The highest is therefore 7, and the next number is BLU008 rather than
                // BLU013.
                foreach (string name in new[] { "BLU001", "BLU007", "BLUE12", "BLU12", "ABC009" })
                {
                    company.Execute("insert into tblCustomers (strCustName) values (@p0)", name);
                }

                // CompanyOptions is static, so GenerateNumber reads the width set here. A prefix
                // with no matches, such as ACE, starts at 001.
                Common.CompanyOptions.ARCodeConSeg2CharCount = 3;
                Assert.Equal("BLU008", Common.GenerateNumber(Module.AR, "BLU", ref connection, ref transaction));
                Assert.Equal("ACE001", Common.GenerateNumber(Module.AR, "ACE", ref connection, ref transaction));

                // The running number no longer fits segment 2.
                company.Execute("insert into tblCustomers (strCustName) values ('BLU999')");
                // After BLU999 the next number would be 1000, which has four digits, so the answer
                // is empty instead of a wider number.
                Assert.Equal(string.Empty, Common.GenerateNumber(Module.AR, "BLU", ref connection, ref transaction));

                // Vendors are numbered from tblVendors with the AP width.
                company.Execute("insert into tblVendors (strVendName) values ('SKY05')");
                Common.CompanyOptions.APCodeConSeg2CharCount = 2;
                // SKY05 at width 2 gives SKY06.
                Assert.Equal("SKY06", Common.GenerateNumber(Module.AP, "SKY", ref connection, ref transaction));
            }
        }

        [Fact]
        public void ExchangeRateIsTheLatestOnOrBeforeTheDate()
        {
            using (TestCompany company = new TestCompany())
            {
                company.Execute("insert into tblCurrencyRates (strCurrency, dteDate, decRate) values ('EUR', @p0, 18.5)", new DateTime(2024, 1, 1));
                company.Execute("insert into tblCurrencyRates (strCurrency, dteDate, decRate) values ('EUR', @p0, 19.25)", new DateTime(2024, 2, 1));
                SqlConnection connection = company.Connection;
                SqlTransaction transaction = null;

                // The latest rate for the first currency dated on or before the asked date wins. A
                // day between the two rates gets the earlier one, and the second rate's own day
                // gets the second rate.
                Assert.Equal(18.5m, Common.GetExchangeRate("EUR", "USD", new DateTime(2024, 1, 31), ref connection, ref transaction));
                Assert.Equal(19.25m, Common.GetExchangeRate("EUR", "USD", new DateTime(2024, 2, 1), ref connection, ref transaction));
                // A date before every stored rate gives 1, and so does a pair of equal currencies.
                Assert.Equal(1m, Common.GetExchangeRate("EUR", "USD", new DateTime(2023, 12, 31), ref connection, ref transaction));
                Assert.Equal(1m, Common.GetExchangeRate("USD", "USD", new DateTime(2024, 2, 1), ref connection, ref transaction));
            }
        }
    }
}
