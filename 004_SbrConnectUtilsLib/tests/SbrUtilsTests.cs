/*
 * Checks how SbrUtils maps payer and payee view models into payload objects, how it serialises
 * them to XML and how its character filter works. Each test takes a fresh view from Payer or
 * Payee, changes the fields under test, runs GeneratePayEvntPayloadDb or
 * GeneratePayEvntEmpPayloadDb and asserts on the object graph that comes back. The asserts pin
 * down the mapping rules: spaces are stripped from identifiers, blank or zero inputs become null
 * groups or false Specified flags, and money is rounded to two places. The three shared empty
 * lists stand for a payee with no ETPs, allowances or deductions.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using Xunit;

public class SbrUtilsTests
{
    /// <summary>
    /// Returns a new view on each call, so a test can change fields without affecting other tests.
    /// Its values are chosen so the mapping must alter them: spaces inside the ABN, a
    /// whitespace-only WPN, a caret in the address line and totals with three or four decimals.
    /// </summary>
    static PayEvnt0003View Payer() => new PayEvnt0003View
    {
        BmsId = "BMS-1", PayerAbn = "12 345 678 901", PayerWpn = "  ", PayerOrganisationName = "Acme Pty Ltd",
        PayerAddressLine1 = "1 Main St ^", PayerPostcode = "2000", PayUpdateDate = new DateTime(2026, 6, 30),
        PayeeRecordCount = 2, RunDateTimeStamp = new DateTime(2026, 7, 1, 10, 0, 0, DateTimeKind.Utc), SubmissionId = "S1",
        PayerTotalPaygwAmount = 1234.5678M, PayerTotalATOGrossPayments = 5000.005M, RpPayerDeclarationAcceptanceIndicator = true
    };

    /// <summary>
    /// Builds a fresh payee with a day and year of birth but no month, no cessation date, no
    /// contact details and no ABN, and with three-decimal amounts. This lets the tests see which
    /// groups are dropped and where rounding lands.
    /// </summary>
    static PayEvnt0003EmpView Payee() => new PayEvnt0003EmpView
    {
        PayeeTFN = "123 456 782", PayeePayrollID = "E1", PayeeFamilyName = "Smith", PayeeFirstName = "Jo",
        PayeeDayofBirth = 5, PayeeYearofBirth = 1980, PayeeAddressLine1 = "2 High St", PayeeStateOrTerritory = "NSW",
        PayeePostcode = "2001", PayeeCommencementDate = new DateTime(2020, 1, 1), PeriodStartDate = new DateTime(2026, 7, 1),
        PeriodEndDate = new DateTime(2026, 7, 14), InbPayeeGrossPayments = 1000.456M, InbPayeeTotalInbPaygwAmount = 200.004M,
        OteAmount = 1000M, SuperGuaranteeAmount = 115M
    };

    /// <summary>
    /// Shared by every test and relied on to stay empty; an empty list leaves the matching payload
    /// collection null, as the mapping test asserts.
    /// </summary>
    static readonly List<PayEvnt0003EmpEtpView> NoEtp = new List<PayEvnt0003EmpEtpView>();
    static readonly List<PayEvnt0003EmpAllowanceItemView> NoAllowance = new List<PayEvnt0003EmpAllowanceItemView>();
    static readonly List<PayEvnt0003EmpDeductionItemView> NoDeduction = new List<PayEvnt0003EmpDeductionItemView>();

    [Fact]
    public void PayEvnt0003_MapsPayerWithRoundedTotals()
    {
        // The second argument is false here; passing true, as the next test shows, leaves the
        // payer totals group out.
        var rp = SbrUtils.GeneratePayEvntPayloadDb(Payer(), false).Rp;

        Assert.Equal("BMS-1", rp.SoftwareInformationBusinessManagementSystemId);
        // Spaces are removed from the ABN, and the whitespace-only WPN comes out as null rather
        // than as an empty string.
        Assert.Equal("12345678901", rp.AustralianBusinessNumberId);
        Assert.Null(rp.WithholdingPayerNumberId);
        // Only the caret is stripped; the space before it stays, so the line is not trimmed.
        Assert.Equal("1 Main St ", rp.AddressDetailsPostal.Line1T);
        Assert.Equal(2, rp.Payroll.InteractionRecordCt);
        // Money is rounded to two places: 1234.5678 becomes 1234.57, while the midpoint 5000.005
        // becomes 5000.00, so halves round to the even cent rather than away from zero.
        Assert.Equal(1234.57M, rp.Payroll.IncomeTaxAndRemuneration.PayAsYouGoWithholdingTaxWithheldA);
        Assert.Equal(5000.00M, rp.Payroll.IncomeTaxAndRemuneration.TotalGrossPaymentsWithholdingA);
        Assert.True(rp.Declaration.StatementAcceptedI);
    }

    [Fact]
    public void PayEvnt0003_UpdateLeavesTotalsOut_AgentOnlyWithAbn()
    {
        var view = Payer();
        // With the update flag true the totals group is null, even though the view still carries
        // totals.
        Assert.Null(SbrUtils.GeneratePayEvntPayloadDb(view, true).Rp.Payroll.IncomeTaxAndRemuneration);
        Assert.Null(SbrUtils.GeneratePayEvntPayloadDb(view, false).Int);

        // Setting an agent ABN and number makes the intermediary group appear, with spaces
        // stripped from both: 98 765 432 109 becomes 98765432109 and 123 45 becomes 12345.
        view.IntRegisteredAgentAbn = "98 765 432 109";
        view.IntRegisteredAgentNumber = "123 45";
        var agent = SbrUtils.GeneratePayEvntPayloadDb(view, false).Int;
        Assert.Equal("98765432109", agent.AustralianBusinessNumberId);
        Assert.Equal("12345", agent.TaxAgentNumberId);
    }

    [Fact]
    public void PayEvntEmp0003_MapsPayeeAndRoundsAmounts()
    {
        var payee = SbrUtils.GeneratePayEvntEmpPayloadDb(Payee(), NoEtp, NoAllowance, NoDeduction).Payee;
        var rem = payee.RemunerationIncomeTaxPayAsYouGoWithholding;

        Assert.Equal("123456782", payee.Identifiers.TaxFileNumberId);
        Assert.Null(payee.Identifiers.AustralianBusinessNumberId);
        Assert.Equal("NSW", payee.AddressDetails.StateOrTerritoryC);
        Assert.Equal("2001", payee.AddressDetails.PostcodeT);
        // No contact details are set on the view, so the contact group is absent rather than
        // empty.
        Assert.Null(payee.ElectronicContact);
        Assert.Equal(new DateTime(2020, 1, 1), payee.EmployerConditions.EmploymentStartD);
        // Without a cessation date the end date is marked unspecified, which keeps it out of the
        // XML.
        Assert.False(payee.EmployerConditions.EmploymentEndDSpecified);
        // 1000.456 rounds up to 1000.46, and 200.004 rounds down to 200.00.
        Assert.Equal(1000.46M, rem.IndividualNonBusiness.GrossA);
        Assert.Equal(200.00M, rem.IndividualNonBusiness.TaxWithheldA);
        // A false Specified flag stands for an amount the view leaves unset. The super guarantee
        // amount is 115, so its flag is true, while the reportable employer contribution stays
        // unset.
        Assert.False(rem.IndividualNonBusiness.CommunityDevelopmentEmploymentProjectASpecified);
        Assert.True(rem.SuperannuationContribution.EmployerContributionsSuperannuationGuaranteeASpecified);
        Assert.False(rem.SuperannuationContribution.EmployerReportableASpecified);
        // Empty ETP, allowance and deduction lists give null arrays, and a view with no onboarding
        // data gives a null onboarding group.
        Assert.Null(rem.EmploymentTerminationPaymentCollection);
        Assert.Null(rem.AllowanceCollection);
        Assert.Null(rem.DeductionCollection);
        Assert.Null(payee.Onboarding);
    }

    [Fact]
    public void PayEvntEmp0003_ZeroOrMissingAmountsLeaveTheirGroupOut()
    {
        var view = Payee();
        // 0.001 rounds to zero and the withheld amount is null, so the whole non-business group is
        // dropped. A zero voluntary agreement payment and a zero lump sum D drop their groups in
        // the same way.
        view.InbPayeeGrossPayments = 0.001M;
        view.InbPayeeTotalInbPaygwAmount = null;
        view.PayeeVoluntaryAgreementGrossPayment = 0M;
        // Only tax withheld is set for the working holiday group, yet the group is kept with gross
        // 0, so one non-zero amount is enough to keep a group.
        view.PayeeWorkingHolidayMakerPaygwAmount = 12.5M;
        view.PayeeLumpSumPaymentD = 0M;
        // Only the exempt fringe benefit amount is set, so of the two flags only the exempt one is
        // true.
        view.PayeeRfbExemptAmount = 300M;
        var rem = SbrUtils.GeneratePayEvntEmpPayloadDb(view, NoEtp, NoAllowance, NoDeduction).Payee.RemunerationIncomeTaxPayAsYouGoWithholding;

        Assert.Null(rem.IndividualNonBusiness);
        Assert.Null(rem.VoluntaryAgreement);
        Assert.Null(rem.UnusedAnnualOrLongServiceLeavePayment);
        Assert.Equal(0M, rem.WorkingHolidayMaker.GrossA);
        Assert.Equal(12.5M, rem.WorkingHolidayMaker.TaxWithheldA);
        Assert.False(rem.IncomeFringeBenefitsReportable.TaxableIncomeFringeBenefitsReportableASpecified);
        Assert.True(rem.IncomeFringeBenefitsReportable.ExemptIncomeFringeBenefitsReportableASpecified);
    }

    [Fact]
    public void PayEvntEmp0003_ClearsOtherStateAndUnknownPostcode_KeepsCessationAfter1901()
    {
        var view = Payee();
        // The state code OTH is cleared to an empty string, not to null, while postcode 9999 is
        // cleared to null.
        view.PayeeStateOrTerritory = "OTH";
        view.PayeePostcode = "9999";
        // A cessation date in 1900 counts as no date; the 2026 date set below is kept and flagged
        // as specified.
        view.PayeeCessationDate = new DateTime(1900, 1, 1);
        var payee = SbrUtils.GeneratePayEvntEmpPayloadDb(view, NoEtp, NoAllowance, NoDeduction).Payee;
        Assert.Equal("", payee.AddressDetails.StateOrTerritoryC);
        Assert.Null(payee.AddressDetails.PostcodeT);
        Assert.False(payee.EmployerConditions.EmploymentEndDSpecified);

        view.PayeeCessationDate = new DateTime(2026, 7, 10);
        payee = SbrUtils.GeneratePayEvntEmpPayloadDb(view, NoEtp, NoAllowance, NoDeduction).Payee;
        Assert.True(payee.EmployerConditions.EmploymentEndDSpecified);
        Assert.Equal(new DateTime(2026, 7, 10), payee.EmployerConditions.EmploymentEndD);
    }

    [Fact]
    public void PayEvntEmp0003_BirthPartsCarryTheirSpecifiedFlags()
    {
        var birth = SbrUtils.GeneratePayEvntEmpPayloadDb(Payee(), NoEtp, NoAllowance, NoDeduction).Payee.PersonDemographicDetails;
        // Day 5 and year 1980 are mapped with their flags set, and the month, which the view
        // lacks, stays unspecified.
        Assert.Equal(5, birth.BirthDm);
        Assert.True(birth.BirthDmSpecified);
        Assert.False(birth.BirthMSpecified);
        Assert.Equal(1980, birth.BirthY);

        var view = Payee();
        // With both day and year at zero, the whole demographic group is null.
        view.PayeeDayofBirth = 0;
        view.PayeeYearofBirth = 0;
        Assert.Null(SbrUtils.GeneratePayEvntEmpPayloadDb(view, NoEtp, NoAllowance, NoDeduction).Payee.PersonDemographicDetails);
    }

    [Fact]
    public void PayEvntEmp0003_MapsEtpAllowanceDeductionAndOnboarding()
    {
        var view = Payee();
        // Setting a residency status, the loan indicator and a declaration makes the onboarding
        // group appear.
        view.TfndPayeeResidencyStatus = "1";
        view.PayeeTradeSupportLoanIndicator = true;
        view.PayeeDeclarationAcceptanceIndicator = true;
        view.PayeeDeclarationDate = new DateTime(2026, 7, 2);
        // The two ETPs keep their list order. The first one's taxable component of 99.999 rounds
        // to 100.00, and the second carries only its type code and withheld amount.
        var etps = new List<PayEvnt0003EmpEtpView>
        {
            new PayEvnt0003EmpEtpView { EtpCode = "R", PayeeEtpPaymentDate = new DateTime(2026, 7, 3), PayeeTerminationPaymentTaxableComponent = 99.999M },
            new PayEvnt0003EmpEtpView { EtpCode = "O", PayeeTotalEtpPaygwAmount = 10M }
        };
        // The midpoint 50.555 rounds up to 50.56 because 6 is the even cent, and 7.777 rounds to
        // 7.78.
        var allowances = new List<PayEvnt0003EmpAllowanceItemView> { new PayEvnt0003EmpAllowanceItemView { AllowanceType = "CD", PayeeAllowanceAmount = 50.555M } };
        var deductions = new List<PayEvnt0003EmpDeductionItemView> { new PayEvnt0003EmpDeductionItemView { DeductionType = "F", PayeeDeductionAmount = 7.777M } };

        var payee = SbrUtils.GeneratePayEvntEmpPayloadDb(view, etps, allowances, deductions).Payee;
        var rem = payee.RemunerationIncomeTaxPayAsYouGoWithholding;

        Assert.Equal(2, rem.EmploymentTerminationPaymentCollection.Length);
        Assert.Equal(100.00M, rem.EmploymentTerminationPaymentCollection[0].SuperannuationEmploymentTerminationTaxableComponentTotalA);
        Assert.Equal(new DateTime(2026, 7, 3), rem.EmploymentTerminationPaymentCollection[0].PaymentRecordPaymentEffectiveD);
        Assert.Equal("O", rem.EmploymentTerminationPaymentCollection[1].TypeC);
        Assert.Equal(10M, rem.EmploymentTerminationPaymentCollection[1].TaxWithheldA);
        Assert.Equal(50.56M, Assert.Single(rem.AllowanceCollection).IndividualNonBusinessEmploymentAllowancesA);
        Assert.Equal(7.78M, Assert.Single(rem.DeductionCollection).A);
        // The one trade support loan indicator sets the study and training loan flag, while the
        // financial supplement flag stays false.
        Assert.True(payee.Onboarding.TFND.IncomeTaxPayAsYouGoWithholdingStudyAndTrainingLoanRepaymentI);
        Assert.False(payee.Onboarding.TFND.StudentLoanStudentFinancialSupplementSchemeI);
        Assert.Equal(new DateTime(2026, 7, 2), payee.Onboarding.Declaration.SignatureD);
    }

    [Fact]
    public void SerializeToString_WritesElementsNamedAfterProperties()
    {
        // Mapping the empty prefix to an empty namespace keeps the serializer from writing its
        // default namespace attributes, and the assert below shows the output starts directly with
        // the root element, with no declaration.
        var ns = new XmlSerializerNamespaces();
        ns.Add("", "");
        var xml = SbrUtils.SerializeToString(typeof(PAYEVNTEMP0003),
            SbrUtils.GeneratePayEvntEmpPayloadDb(Payee(), NoEtp, NoAllowance, NoDeduction), ns);

        Assert.StartsWith("<PAYEVNTEMP0003>", xml);
        Assert.Contains("<TaxFileNumberId>123456782</TaxFileNumberId>", xml);
        Assert.Contains("<BirthDm>5</BirthDm>", xml);
        // XmlSerializer omits a member whose Specified flag is false, so the unset birth month and
        // the unset end date leave no element at all.
        Assert.DoesNotContain("<BirthM>", xml);
        Assert.DoesNotContain("EmploymentEndD", xml);
    }

    [Fact]
    public void StripIllegalChars_KeepsAllowedCharactersOnly()
    {
        // Letters, digits, spaces and the marks / ' , # ( ) & . are kept; the accented letter, the
        // en dash, the caret, braces and angle brackets are removed.
        Assert.Equal("Unit 3/14 O'Brien St, #5 (rear) & co.", SbrUtils.StripIllegalChars("Unit 3/14 O'Brien St, #5 (rear) & co.\u00e9\u2013^{}<>"));
        // The PAYEVNT0004 variant also drops the accented letter and the plus sign, joining the
        // letters that remain.
        Assert.Equal("Zoe", SbrUtilsPAYEVNT0004.StripIllegalChars("Zo\u00eb+e"));
        // Null passes through as null, and an empty string stays empty.
        Assert.Null(SbrUtils.StripIllegalChars(null));
        Assert.Equal("", SbrUtilsPAYEVNT0004.StripIllegalChars(""));
    }
}
