/*
 * Checks how SbrUtilsPAYEVNT0004 maps database views to the serializable PAYEVNT0004 and
 * PAYEVNTEMP0004 records. The mapping strips spaces from ABN, TFN and WPN and turns blank strings
 * into null. It rounds amounts to two decimals and sets the Specified flags that tell
 * XmlSerializer whether to write an optional value. The update flag drops the payer totals.
 * Payee() returns a new view on each call, so a test can change one without touching others. The
 * static lists are the empty child inputs.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
using Xunit;

public class SbrUtilsPAYEVNT0004Tests
{
    /// <summary>
    /// Several values test edge cases: a blank previous payroll id, a birth month without day or
    /// year, state OTH and postcode 9999.
    /// </summary>
    static PayEvnt0004EmpView Payee() => new PayEvnt0004EmpView
    {
        PayeeTFN = "123 456 782", ContractorABN = "11 222 333 444", PayeePayrollID = "E1", PayeePreviousPayrollID = " ",
        PayeeFamilyName = "Smith", PayeeMonthofBirth = 3, PayeeStateOrTerritory = "OTH", PayeePostcode = "9999",
        PayeeCommencementDate = new DateTime(2020, 1, 1), PayeeCessationDate = new DateTime(2026, 7, 10), CessationTypeCode = "V",
        TaxOffsetAmount = 100M, PeriodStartDate = new DateTime(2026, 7, 1), PeriodEndDate = new DateTime(2026, 7, 14), FinalEventIndicator = true
    };

    /// <summary>
    /// These lists are shared by all tests and only passed in as empty inputs.
    /// </summary>
    static readonly List<PayEvnt0004EmpDeductionItemView> NoDeduction = new List<PayEvnt0004EmpDeductionItemView>();
    static readonly List<PayEvnt0004EmpRfbView> NoRfb = new List<PayEvnt0004EmpRfbView>();
    static readonly List<PayEvnt0004EmpSuperEntitlementYtdView> NoSuper = new List<PayEvnt0004EmpSuperEntitlementYtdView>();
    static readonly List<PayEvnt0004EmpIncomeStreamItem> NoStream = new List<PayEvnt0004EmpIncomeStreamItem>();

    [Fact]
    public void PayEvnt0004_MapsPayerAndLeavesTotalsOutOfAnUpdate()
    {
        var view = new PayEvnt0004View
        {
            BmsId = "BMS-1", PreviousBmsId = "", PayerAbn = "12 345 678 901", PayerWpn = "W 1", PayerBranchCode = 1,
            PayeeRecordCount = 3, PayerTotalPaygwAmount = 10.005M, PayerTotalGrossPaymentsAmount = null,
            IntRegisteredAgentAbn = "98 765 432 109", IntRegisteredAgentNumber = "  "
        };
        // false: not an update, so the payer totals are kept.
        var payEvnt = SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(view, false);

        Assert.Equal("12345678901", payEvnt.Rp.AustralianBusinessNumberId);
        Assert.Equal("W1", payEvnt.Rp.WithholdingPayerNumberId);
        // An empty PreviousBmsId becomes null rather than an empty element.
        Assert.Null(payEvnt.Rp.PreviousSoftwareInformationBusinessManagementSystemId);
        Assert.Equal("1", payEvnt.Rp.OrganisationDetailsOrganisationBranchC);
        // The expected values fit round-half-to-even to two decimals. 10.005 becomes 10.00 because
        // the kept digit 0 is even, while 10.555 becomes 10.56 and 80.125 becomes 80.12.
        Assert.Equal(10.00M, payEvnt.Rp.Payroll.IncomeTaxAndRemuneration.PayAsYouGoWithholdingTaxWithheldA);
        // A null gross payments amount maps to 0.
        Assert.Equal(0M, payEvnt.Rp.Payroll.IncomeTaxAndRemuneration.TotalGrossPaymentsWithholdingA);
        Assert.Equal("98765432109", payEvnt.Int.AustralianBusinessNumberId);
        // An agent number of only spaces maps to null.
        Assert.Null(payEvnt.Int.TaxAgentNumberId);

        // With the update flag set, the whole IncomeTaxAndRemuneration block is null, not zeroed.
        Assert.Null(SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb(view, true).Rp.Payroll.IncomeTaxAndRemuneration);
    }

    [Fact]
    public void PayEvntEmp0004_MapsPayeeConditionsAndBirth()
    {
        var payee = SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(Payee(), NoDeduction, NoRfb, NoSuper, NoStream).Payee;

        Assert.Equal("123456782", payee.Identifiers.TaxFileNumberId);
        Assert.Equal("11222333444", payee.Identifiers.AustralianBusinessNumberId);
        Assert.Null(payee.Identifiers.PreviousPayrollIDEmploymentPayrollNumberId);
        // Day and year are left at 0, so only the month is marked as specified.
        Assert.False(payee.PersonDemographicDetailsBirth.DmSpecified);
        Assert.True(payee.PersonDemographicDetailsBirth.MSpecified);
        Assert.Equal(3, payee.PersonDemographicDetailsBirth.M);
        Assert.False(payee.PersonDemographicDetailsBirth.YSpecified);
        // OTH as state maps to an empty code, and postcode 9999 maps to null.
        Assert.Equal("", payee.AddressDetails.StateOrTerritoryC);
        Assert.Null(payee.AddressDetails.PostcodeT);
        Assert.Equal("V", payee.EmployerConditions.CessationTypeC);
        // TaxTreatmentC stays null because the view does not set it.
        Assert.Null(payee.EmployerConditions.TaxTreatmentC);
        Assert.True(payee.EmployerConditions.TaxOffsetClaimTotalASpecified);
        Assert.True(payee.EmployerConditions.EmploymentEndDSpecified);
        Assert.True(payee.PayrollPeriod.RemunerationPayrollEventFinalI);
        // Empty inputs give null collections, not empty arrays, so XmlSerializer writes no element
        // for them.
        Assert.Null(payee.PayrollPeriod.RemunerationCollection);
        Assert.Null(payee.PayrollPeriod.DeductionCollection);

        var view = Payee();
        // With month 0 and no day or year, there is no birth element at all. With this cessation
        // date, EmploymentEndDSpecified turns false.
        view.PayeeMonthofBirth = 0;
        view.PayeeCessationDate = new DateTime(1901, 1, 1);
        payee = SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(view, NoDeduction, NoRfb, NoSuper, NoStream).Payee;
        Assert.Null(payee.PersonDemographicDetailsBirth);
        Assert.False(payee.EmployerConditions.EmploymentEndDSpecified);
    }

    [Fact]
    public void PayEvntEmp0004_MapsIncomeStreamsDeductionsSuperAndRfb()
    {
        // An income stream item holds its stream view plus lists of paid leave, allowances, salary
        // sacrifice, lump sums and ETPs.
        var stream = new PayEvnt0004EmpIncomeStreamItem();
        stream.PayEvnt0004EmpIncomeStreamView.IncomeStreamTypeCode = "SAW";
        stream.PayEvnt0004EmpIncomeStreamView.GrossAmount = 1500.499M;
        stream.PayEvnt0004EmpIncomeStreamView.PaygwAmount = 300.001M;
        stream.PayEvnt0004EmpPaidLeaveViewList.Add(new PayEvnt0004EmpPaidLeaveView { PaidLeaveTypeCode = "O", PaidLeavePaymentAmount = 80.125M });
        stream.PayEvnt0004EmpAllowanceItemViewList.Add(new PayEvnt0004EmpAllowanceItemView { AllowanceTypeCode = "CD", PayeeAllowanceAmount = 20.004M });
        stream.PayEvnt0004EmpSalarySacrificeViewList.Add(new PayEvnt0004EmpSalarySacrificeView { SalarySacrificeTypeCode = "S", SalarySacrificeAmount = 50M });
        stream.PayEvnt0004EmpLumpSumPaymentViewList.Add(new PayEvnt0004EmpLumpSumPaymentView { LumpSumTypeCode = "E", LumpSumFY = 2025, LumpSumPaymentAmount = 10.555M });
        stream.PayEvnt0004EmpEtpViewList.Add(new PayEvnt0004EmpEtpView { EtpCode = "R", PayeeEtpPaymentDate = new DateTime(2026, 7, 9), PayeeTotalEtpPaygwAmount = 5.555M });
        stream.PayEvnt0004EmpEtpViewList.Add(new PayEvnt0004EmpEtpView { EtpCode = "O", PayeeTotalEtpPaygwAmount = 1M });
        var other = new PayEvnt0004EmpIncomeStreamItem();
        other.PayEvnt0004EmpIncomeStreamView.IncomeStreamTypeCode = "FEI";
        other.PayEvnt0004EmpIncomeStreamView.CountryCode = "nz";

        var period = SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(Payee(),
            new List<PayEvnt0004EmpDeductionItemView> { new PayEvnt0004EmpDeductionItemView { DeductionType = "F", PayeeDeductionAmount = 1.239M } },
            new List<PayEvnt0004EmpRfbView> { new PayEvnt0004EmpRfbView { RfbExemptionStatusCode = "T", PayeeRfbAmount = 999.995M } },
            new List<PayEvnt0004EmpSuperEntitlementYtdView> { new PayEvnt0004EmpSuperEntitlementYtdView { SuperEntitlementTypeCode = "L", SuperEntitlementAmount = 172.5M } },
            new List<PayEvnt0004EmpIncomeStreamItem> { stream, other }).Payee.PayrollPeriod;

        // Each stream becomes one remuneration entry, in input order.
        Assert.Equal(2, period.RemunerationCollection.Length);
        var saw = period.RemunerationCollection[0];
        // 1500.499 rounds to 1500.50, and 300.001 rounds to 300.00.
        Assert.Equal(1500.50M, saw.GrossA);
        Assert.True(saw.GrossASpecified);
        Assert.Equal(300.00M, saw.IncomeTaxPayAsYouGoWithholdingTaxWithheldA);
        // An overtime amount that was never set stays unspecified.
        Assert.False(saw.OvertimePaymentASpecified);
        // A stream without a CountryCode gets a null country; the FEI stream below gets "nz".
        Assert.Null(saw.AddressDetailsCountryC);
        Assert.Equal(80.12M, Assert.Single(saw.PaidLeaveCollection).PaymentA);
        Assert.Equal(20.00M, Assert.Single(saw.AllowanceCollection).EmploymentAllowancesA);
        Assert.Equal("S", Assert.Single(saw.SalarySacrificeCollection).TypeC);
        Assert.Equal(2025, saw.LumpSumCollection[0].FinancialY);
        Assert.True(saw.LumpSumCollection[0].FinancialYSpecified);
        Assert.Equal(10.56M, saw.LumpSumCollection[0].PaymentsA);
        // 5.555 rounds to 5.56. An ETP taxable amount that was never set stays unspecified.
        Assert.Equal(5.56M, saw.EmploymentTerminationPaymentCollection[0].IncomePayAsYouGoWithholdingA);
        Assert.False(saw.EmploymentTerminationPaymentCollection[0].IncomeTaxableASpecified);
        Assert.Equal(new DateTime(2026, 7, 9), saw.EmploymentTerminationPaymentCollection[0].IncomeD);
        // The second ETP's code lands in the withholding type code.
        Assert.Equal("O", saw.EmploymentTerminationPaymentCollection[1].IncomeTaxPayAsYouGoWithholdingTypeC);
        Assert.Equal("nz", period.RemunerationCollection[1].AddressDetailsCountryC);
        // A stream with no child rows keeps its child collections null.
        Assert.Null(period.RemunerationCollection[1].PaidLeaveCollection);
        Assert.Equal(1.24M, Assert.Single(period.DeductionCollection).RemunerationA);
        Assert.Equal("L", Assert.Single(period.SuperannuationContributionCollection).EntitlementTypeC);
        // 999.995 rounds to 1000.00 because the kept digit 9 is odd, so the half rounds up.
        Assert.Equal(1000.00M, Assert.Single(period.IncomeFringeBenefitsReportableCollection).A);
    }

    [Fact]
    public void SerializeToString_WritesThePayeeRecord()
    {
        var ns = new XmlSerializerNamespaces();
        ns.Add("", "");
        // The empty namespace mapping makes the root a plain <PAYEVNTEMP0004> with no
        // declarations.
        var xml = SbrUtilsPAYEVNT0004.SerializeToString(typeof(PAYEVNTEMP0004),
            SbrUtilsPAYEVNT0004.GeneratePayEvntEmpPayloadDb(Payee(), NoDeduction, NoRfb, NoSuper, NoStream), ns);

        Assert.StartsWith("<PAYEVNTEMP0004>", xml);
        Assert.Contains("<M>3</M>", xml);
        // DmSpecified is false, so the day element is not written, while the month is.
        Assert.DoesNotContain("<Dm>", xml);
        Assert.Contains("<CessationTypeC>V</CessationTypeC>", xml);
    }
}
