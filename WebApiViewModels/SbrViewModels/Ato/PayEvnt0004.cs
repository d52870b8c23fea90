/*
 * Declares the object shape that XmlSerializer turns into the PAYEVNT0004 payer record and the
 * PAYEVNTEMP0004 payee record. On the payer side, Rp adds a previous software id, and the postal
 * address keeps only the postcode and country. On the payee side, pay detail moves under
 * Payee/PayrollPeriod. There, remuneration is a list of income streams, each with its own lists of
 * leave, allowances, salary sacrifice, lump sums and termination payments, while deductions, super
 * and fringe benefits sit beside them on the period. Many amounts are nullable and paired with an
 * XmlIgnore Specified flag, which decides whether the element is written at all.
 */
using System;
using System.Xml.Serialization;

// PAYEVNT0004 and PAYEVNTEMP0004 as plain XmlSerializer classes: each element is named after its property.
// ElectronicContact serves both records and is defined once, in PayEvnt0004.
namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004
{
    /// <summary>
    /// Root of the payer record; a null Int writes no element.
    /// </summary>
    public class PAYEVNT0004
    {
        public Rp Rp { get; set; }
        public Int Int { get; set; }
    }

    /// <summary>
    /// These classes share names with the 0003 classes but live in a different namespace, so code
    /// that handles both versions must qualify them.
    /// </summary>
    public class Rp
    {
        public string SoftwareInformationBusinessManagementSystemId { get; set; }
        public string AustralianBusinessNumberId { get; set; }
        public string WithholdingPayerNumberId { get; set; }
        /// <summary>
        /// A null previous software id drops the element, so it is written only when set.
        /// </summary>
        public string PreviousSoftwareInformationBusinessManagementSystemId { get; set; }
        public string OrganisationDetailsOrganisationBranchC { get; set; }
        public OrganisationName OrganisationName { get; set; }
        public ElectronicContact ElectronicContact { get; set; }
        public AddressDetailsPostal AddressDetailsPostal { get; set; }
        public Payroll Payroll { get; set; }
        public Declaration Declaration { get; set; }
    }

    public class Int
    {
        public string AustralianBusinessNumberId { get; set; }
        public string TaxAgentNumberId { get; set; }
        public string PersonUnstructuredNameFullNameT { get; set; }
        public ElectronicContact ElectronicContact { get; set; }
        public Declaration Declaration { get; set; }
    }

    public class OrganisationName
    {
        public string DetailsOrganisationalNameT { get; set; }
        public string PersonUnstructuredNameFullNameT { get; set; }
    }

    public class ElectronicContact
    {
        public string ElectronicMailAddressT { get; set; }
        public string TelephoneMinimalN { get; set; }
    }

    public class AddressDetailsPostal
    {
        public string PostcodeT { get; set; }
        public string CountryC { get; set; }
    }

    public class Payroll
    {
        public DateTime PaymentRecordTransactionD { get; set; }
        public int InteractionRecordCt { get; set; }
        public DateTime MessageTimestampGenerationDt { get; set; }
        public string InteractionTransactionId { get; set; }
        public bool AmendmentI { get; set; }
        /// <summary>
        /// A null IncomeTaxAndRemuneration removes the totals block; the tests read
        /// TotalGrossPaymentsWithholdingA as 1500.00 when it is present.
        /// </summary>
        public IncomeTaxAndRemuneration IncomeTaxAndRemuneration { get; set; }
    }

    public class IncomeTaxAndRemuneration
    {
        public decimal PayAsYouGoWithholdingTaxWithheldA { get; set; }
        public decimal TotalGrossPaymentsWithholdingA { get; set; }
    }

    /// <summary>
    /// Among these classes only Rp and Int use this Declaration, since the 0004 payee has no
    /// onboarding block.
    /// </summary>
    public class Declaration
    {
        public string SignatoryIdentifierT { get; set; }
        public DateTime SignatureD { get; set; }
        public bool StatementAcceptedI { get; set; }
    }
}

namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp
{
    using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;

    /// <summary>
    /// There is one instance per payee; the tests expect two for the seeded 0004 header.
    /// </summary>
    public class PAYEVNTEMP0004
    {
        public Payee Payee { get; set; }
    }

    public class Payee
    {
        public Identifiers Identifiers { get; set; }
        public PersonNameDetails PersonNameDetails { get; set; }
        /// <summary>
        /// The birth details use their own class and element name, with members Dm, M and Y instead
        /// of the 0003 BirthDm, BirthM and BirthY.
        /// </summary>
        public PersonDemographicDetailsBirth PersonDemographicDetailsBirth { get; set; }
        public AddressDetails AddressDetails { get; set; }
        public ElectronicContact ElectronicContact { get; set; }
        public EmployerConditions EmployerConditions { get; set; }
        public PayrollPeriod PayrollPeriod { get; set; }
    }

    public class Identifiers
    {
        public string TaxFileNumberId { get; set; }
        public string AustralianBusinessNumberId { get; set; }
        public string EmploymentPayrollNumberId { get; set; }
        /// <summary>
        /// A null previous payroll id drops the element.
        /// </summary>
        public string PreviousPayrollIDEmploymentPayrollNumberId { get; set; }
    }

    public class PersonNameDetails
    {
        public string FamilyNameT { get; set; }
        public string GivenNameT { get; set; }
        public string OtherGivenNameT { get; set; }
    }

    public class PersonDemographicDetailsBirth
    {
        /// <summary>
        /// Unlike 0003, the year has a flag too, so all three parts can be left out; all three are
        /// int here, not byte and short.
        /// </summary>
        public int Dm { get; set; }
        [XmlIgnore] public bool DmSpecified { get; set; }
        public int M { get; set; }
        [XmlIgnore] public bool MSpecified { get; set; }
        public int Y { get; set; }
        [XmlIgnore] public bool YSpecified { get; set; }
    }

    public class AddressDetails
    {
        public string Line1T { get; set; }
        public string Line2T { get; set; }
        public string LocalityNameT { get; set; }
        public string StateOrTerritoryC { get; set; }
        public string PostcodeT { get; set; }
        public string CountryC { get; set; }
    }

    /// <summary>
    /// EmploymentStartD is nullable while EmploymentEndD is not, and both still need their flag set
    /// to appear. The three code strings appear whenever they are non-null, and the offset total
    /// needs its flag.
    /// </summary>
    public class EmployerConditions
    {
        public DateTime? EmploymentStartD { get; set; }
        [XmlIgnore] public bool EmploymentStartDSpecified { get; set; }
        public DateTime EmploymentEndD { get; set; }
        [XmlIgnore] public bool EmploymentEndDSpecified { get; set; }
        public string PaymentBasisC { get; set; }
        public string CessationTypeC { get; set; }
        public string TaxTreatmentC { get; set; }
        public decimal? TaxOffsetClaimTotalA { get; set; }
        [XmlIgnore] public bool TaxOffsetClaimTotalASpecified { get; set; }
    }

    /// <summary>
    /// The start date, end date and final flag are always written. Each of the four arrays becomes
    /// a Collection wrapper, and a null array writes nothing.
    /// </summary>
    public class PayrollPeriod
    {
        public DateTime StartD { get; set; }
        public DateTime EndD { get; set; }
        public bool RemunerationPayrollEventFinalI { get; set; }
        public Remuneration[] RemunerationCollection { get; set; }
        public Deduction[] DeductionCollection { get; set; }
        public SuperannuationContribution[] SuperannuationContributionCollection { get; set; }
        public IncomeFringeBenefitsReportable[] IncomeFringeBenefitsReportableCollection { get; set; }
    }

    /// <summary>
    /// One income stream. IncomeStreamTypeC and AddressDetailsCountryC are written when non-null,
    /// and every amount needs its Specified flag to appear.
    /// </summary>
    public class Remuneration
    {
        public string IncomeStreamTypeC { get; set; }
        public string AddressDetailsCountryC { get; set; }
        public decimal? IncomeTaxPayAsYouGoWithholdingTaxWithheldA { get; set; }
        [XmlIgnore] public bool IncomeTaxPayAsYouGoWithholdingTaxWithheldASpecified { get; set; }
        public decimal? IncomeTaxForeignWithholdingA { get; set; }
        [XmlIgnore] public bool IncomeTaxForeignWithholdingASpecified { get; set; }
        public decimal? IndividualNonBusinessExemptForeignEmploymentIncomeA { get; set; }
        [XmlIgnore] public bool IndividualNonBusinessExemptForeignEmploymentIncomeASpecified { get; set; }
        public decimal? GrossA { get; set; }
        [XmlIgnore] public bool GrossASpecified { get; set; }
        public decimal? OvertimePaymentA { get; set; }
        [XmlIgnore] public bool OvertimePaymentASpecified { get; set; }
        public decimal? GrossBonusesAndCommissionsA { get; set; }
        [XmlIgnore] public bool GrossBonusesAndCommissionsASpecified { get; set; }
        public decimal? GrossDirectorsFeesA { get; set; }
        [XmlIgnore] public bool GrossDirectorsFeesASpecified { get; set; }
        public decimal? IndividualNonBusinessCommunityDevelopmentEmploymentProjectA { get; set; }
        [XmlIgnore] public bool IndividualNonBusinessCommunityDevelopmentEmploymentProjectASpecified { get; set; }
        public PaidLeave[] PaidLeaveCollection { get; set; }
        public Allowance[] AllowanceCollection { get; set; }
        public SalarySacrifice[] SalarySacrificeCollection { get; set; }
        public LumpSum[] LumpSumCollection { get; set; }
        public EmploymentTerminationPayment[] EmploymentTerminationPaymentCollection { get; set; }
    }

    /// <summary>
    /// Both members are always written for each leave item.
    /// </summary>
    public class PaidLeave
    {
        public string TypeC { get; set; }
        public decimal PaymentA { get; set; }
    }

    /// <summary>
    /// The amount is named EmploymentAllowancesA here but
    /// IndividualNonBusinessEmploymentAllowancesA in 0003, so mapping between the versions must
    /// rename it.
    /// </summary>
    public class Allowance
    {
        public string TypeC { get; set; }
        public string OtherAllowanceTypeDe { get; set; }
        public decimal EmploymentAllowancesA { get; set; }
    }

    public class SalarySacrifice
    {
        public string TypeC { get; set; }
        public decimal PaymentA { get; set; }
    }

    /// <summary>
    /// FinancialY appears only when flagged, while PaymentsA is always written.
    /// </summary>
    public class LumpSum
    {
        public string TypeC { get; set; }
        public int? FinancialY { get; set; }
        [XmlIgnore] public bool FinancialYSpecified { get; set; }
        public decimal PaymentsA { get; set; }
    }

    /// <summary>
    /// IncomeD is non-nullable with no flag and is always written; the three amounts need their
    /// flags. The type code is renamed from the 0003 TypeC.
    /// </summary>
    public class EmploymentTerminationPayment
    {
        public string IncomeTaxPayAsYouGoWithholdingTypeC { get; set; }
        public DateTime IncomeD { get; set; }
        public decimal? IncomeTaxFreeA { get; set; }
        [XmlIgnore] public bool IncomeTaxFreeASpecified { get; set; }
        public decimal? IncomeTaxableA { get; set; }
        [XmlIgnore] public bool IncomeTaxableASpecified { get; set; }
        public decimal? IncomePayAsYouGoWithholdingA { get; set; }
        [XmlIgnore] public bool IncomePayAsYouGoWithholdingASpecified { get; set; }
    }

    /// <summary>
    /// Code and amount are renamed RemunerationTypeC and RemunerationA, and both are always
    /// written.
    /// </summary>
    public class Deduction
    {
        public string RemunerationTypeC { get; set; }
        public decimal RemunerationA { get; set; }
    }

    /// <summary>
    /// A list of typed entitlement rows, each always written, where 0003 has a single block of
    /// three flagged amounts.
    /// </summary>
    public class SuperannuationContribution
    {
        public string EntitlementTypeC { get; set; }
        public decimal EmployerContributionsYearToDateA { get; set; }
    }

    /// <summary>
    /// Each item is a code plus an amount A, where 0003 has one block of two flagged amounts.
    /// </summary>
    public class IncomeFringeBenefitsReportable
    {
        public string FringeBenefitsReportableExemptionC { get; set; }
        public decimal A { get; set; }
    }
}
