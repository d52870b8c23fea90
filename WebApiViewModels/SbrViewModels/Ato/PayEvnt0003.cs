/*
 * Declares the object shape that XmlSerializer turns into the PAYEVNT0003 payer record and the
 * PAYEVNTEMP0003 payee record. Nesting follows the properties, so a payer's totals sit at
 * Rp/Payroll/IncomeTaxAndRemuneration and a payee's pay lines sit at
 * Payee/RemunerationIncomeTaxPayAsYouGoWithholding. A null reference property writes no element. A
 * decimal, DateTime, bool or integer property always writes one, unless it has a companion bool
 * named with Specified, marked XmlIgnore, and that bool is false. An array becomes a wrapper
 * element with one child per item, named after the item class.
 */
using System;
using System.Xml.Serialization;

// PAYEVNT0003 and PAYEVNTEMP0003 as plain XmlSerializer classes: each element is named after its property.
// ElectronicContact and Declaration serve both records and are defined once, in PayEvnt.
namespace WebApiViewModels.SbrViewModels.Ato.PayEvnt
{
    /// <summary>
    /// Root of the payer record; a null Int writes no element.
    /// </summary>
    public class PAYEVNT0003
    {
        public Rp Rp { get; set; }
        public Int Int { get; set; }
    }

    /// <summary>
    /// Rp and Int share the ElectronicContact and Declaration classes, so changing either class
    /// changes the XML of both parties and of the payee onboarding declaration.
    /// </summary>
    public class Rp
    {
        public string SoftwareInformationBusinessManagementSystemId { get; set; }
        public string AustralianBusinessNumberId { get; set; }
        public string WithholdingPayerNumberId { get; set; }
        public string OrganisationDetailsOrganisationBranchC { get; set; }
        public OrganisationName OrganisationName { get; set; }
        public ElectronicContact ElectronicContact { get; set; }
        public AddressDetailsPostal AddressDetailsPostal { get; set; }
        /// <summary>
        /// Leaving IncomeTaxAndRemuneration null inside Payroll removes the totals block, as the
        /// update payload in the tests shows.
        /// </summary>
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
        public string Line1T { get; set; }
        public string Line2T { get; set; }
        public string LocalityNameT { get; set; }
        public string StateOrTerritoryC { get; set; }
        public string PostcodeT { get; set; }
        public string CountryC { get; set; }
    }

    /// <summary>
    /// The tests expect InteractionRecordCt to be 2 when two PAYEVNTEMP0003 elements go with the
    /// record.
    /// </summary>
    public class Payroll
    {
        public DateTime PaymentRecordTransactionD { get; set; }
        public int InteractionRecordCt { get; set; }
        public DateTime MessageTimestampGenerationDt { get; set; }
        public string InteractionTransactionId { get; set; }
        /// <summary>
        /// A plain bool is always written, as true or false.
        /// </summary>
        public bool AmendmentI { get; set; }
        public IncomeTaxAndRemuneration IncomeTaxAndRemuneration { get; set; }
    }

    /// <summary>
    /// Both amounts are plain decimals and are always written. A decimal keeps its scale in the
    /// text, so 300.00m gives 300.00 and 300m gives 300.
    /// </summary>
    public class IncomeTaxAndRemuneration
    {
        public decimal PayAsYouGoWithholdingTaxWithheldA { get; set; }
        public decimal TotalGrossPaymentsWithholdingA { get; set; }
    }

    public class Declaration
    {
        public string SignatoryIdentifierT { get; set; }
        /// <summary>
        /// SignatureD is non-nullable with no flag, so it is always written, as DateTime.MinValue
        /// if never set.
        /// </summary>
        public DateTime SignatureD { get; set; }
        public bool StatementAcceptedI { get; set; }
    }
}

namespace WebApiViewModels.SbrViewModels.Ato.PayEvntEmp
{
    using WebApiViewModels.SbrViewModels.Ato.PayEvnt;

    /// <summary>
    /// There is one instance per payee, and the record holds only Payee.
    /// </summary>
    public class PAYEVNTEMP0003
    {
        public Payee Payee { get; set; }
    }

    public class Payee
    {
        public Identifiers Identifiers { get; set; }
        public PersonNameDetails PersonNameDetails { get; set; }
        public PersonDemographicDetails PersonDemographicDetails { get; set; }
        public AddressDetails AddressDetails { get; set; }
        public ElectronicContact ElectronicContact { get; set; }
        public EmployerConditions EmployerConditions { get; set; }
        public RemunerationIncomeTaxPayAsYouGoWithholding RemunerationIncomeTaxPayAsYouGoWithholding { get; set; }
        public Onboarding Onboarding { get; set; }
    }

    public class Identifiers
    {
        /// <summary>
        /// A null TaxFileNumberId drops the element, which is how the second seeded payee appears.
        /// </summary>
        public string TaxFileNumberId { get; set; }
        public string AustralianBusinessNumberId { get; set; }
        public string EmploymentPayrollNumberId { get; set; }
    }

    public class PersonNameDetails
    {
        public string FamilyNameT { get; set; }
        public string GivenNameT { get; set; }
        public string OtherGivenNameT { get; set; }
    }

    public class PersonDemographicDetails
    {
        /// <summary>
        /// Day and month are bytes and are written only when their Specified flag is set. BirthY
        /// has no flag and is always written, as 0 when unset.
        /// </summary>
        public byte BirthDm { get; set; }
        [XmlIgnore] public bool BirthDmSpecified { get; set; }
        public byte BirthM { get; set; }
        [XmlIgnore] public bool BirthMSpecified { get; set; }
        public short BirthY { get; set; }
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

    public class EmployerConditions
    {
        /// <summary>
        /// Both dates are non-nullable, so the Specified flags alone decide whether a start or end
        /// date appears; a date that is set but not flagged is still left out.
        /// </summary>
        public DateTime EmploymentStartD { get; set; }
        [XmlIgnore] public bool EmploymentStartDSpecified { get; set; }
        public DateTime EmploymentEndD { get; set; }
        [XmlIgnore] public bool EmploymentEndDSpecified { get; set; }
    }

    /// <summary>
    /// Each payment block is a reference, so a payee carries only the blocks that are set. The
    /// three arrays become wrappers, for example EmploymentTerminationPaymentCollection holding
    /// EmploymentTerminationPayment elements.
    /// </summary>
    public class RemunerationIncomeTaxPayAsYouGoWithholding
    {
        public PayrollPeriod PayrollPeriod { get; set; }
        public IndividualNonBusiness IndividualNonBusiness { get; set; }
        public VoluntaryAgreement VoluntaryAgreement { get; set; }
        public LabourHireArrangementPayment LabourHireArrangementPayment { get; set; }
        public SpecifiedByRegulationPayment SpecifiedByRegulationPayment { get; set; }
        public JointPetroleumDevelopmentAreaPayment JointPetroleumDevelopmentAreaPayment { get; set; }
        public WorkingHolidayMaker WorkingHolidayMaker { get; set; }
        public PaymentToForeignResident PaymentToForeignResident { get; set; }
        public EmploymentTerminationPayment[] EmploymentTerminationPaymentCollection { get; set; }
        public UnusedAnnualOrLongServiceLeavePayment UnusedAnnualOrLongServiceLeavePayment { get; set; }
        public Allowance[] AllowanceCollection { get; set; }
        public Deduction[] DeductionCollection { get; set; }
        public SuperannuationContribution SuperannuationContribution { get; set; }
        public IncomeFringeBenefitsReportable IncomeFringeBenefitsReportable { get; set; }
    }

    /// <summary>
    /// All three members are value types with no flag, so each period always writes a start date,
    /// an end date and the final flag.
    /// </summary>
    public class PayrollPeriod
    {
        public DateTime StartD { get; set; }
        public DateTime EndD { get; set; }
        public bool PayrollEventFinalI { get; set; }
    }

    /// <summary>
    /// GrossA and TaxWithheldA are always written; the other two amounts appear only when their
    /// flags are true.
    /// </summary>
    public class IndividualNonBusiness
    {
        public decimal GrossA { get; set; }
        public decimal CommunityDevelopmentEmploymentProjectA { get; set; }
        [XmlIgnore] public bool CommunityDevelopmentEmploymentProjectASpecified { get; set; }
        public decimal TaxWithheldA { get; set; }
        public decimal ExemptForeignEmploymentIncomeA { get; set; }
        [XmlIgnore] public bool ExemptForeignEmploymentIncomeASpecified { get; set; }
    }

    public class VoluntaryAgreement
    {
        public decimal GrossA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    public class LabourHireArrangementPayment
    {
        public decimal GrossA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    public class SpecifiedByRegulationPayment
    {
        public decimal GrossA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    /// <summary>
    /// The amount here is named just A, and all three amounts are always written.
    /// </summary>
    public class JointPetroleumDevelopmentAreaPayment
    {
        public decimal A { get; set; }
        public decimal ForeignWithholdingA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    public class WorkingHolidayMaker
    {
        public decimal GrossA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    public class PaymentToForeignResident
    {
        public decimal GrossA { get; set; }
        public decimal ForeignWithholdingA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    /// <summary>
    /// There are no flags, so every item writes all three amounts and its effective date, plus
    /// TypeC when it is non-null.
    /// </summary>
    public class EmploymentTerminationPayment
    {
        public string TypeC { get; set; }
        public DateTime PaymentRecordPaymentEffectiveD { get; set; }
        public decimal SuperannuationTaxFreeComponentA { get; set; }
        public decimal SuperannuationEmploymentTerminationTaxableComponentTotalA { get; set; }
        public decimal TaxWithheldA { get; set; }
    }

    /// <summary>
    /// LumpSumPaymentA is a nested element that holds a code and an amount, while the B, D and E
    /// amounts appear only when flagged.
    /// </summary>
    public class UnusedAnnualOrLongServiceLeavePayment
    {
        public LumpSumPaymentA LumpSumPaymentA { get; set; }
        public decimal LumpSumBA { get; set; }
        [XmlIgnore] public bool LumpSumBASpecified { get; set; }
        public decimal LumpSumDA { get; set; }
        [XmlIgnore] public bool LumpSumDASpecified { get; set; }
        public decimal LumpSumEA { get; set; }
        [XmlIgnore] public bool LumpSumEASpecified { get; set; }
    }

    public class LumpSumPaymentA
    {
        public string LumpSumAC { get; set; }
        public decimal LumpSumAA { get; set; }
    }

    /// <summary>
    /// OtherAllowanceTypeDe is dropped when null, so only the items that set it carry it.
    /// </summary>
    public class Allowance
    {
        public string TypeC { get; set; }
        public string OtherAllowanceTypeDe { get; set; }
        public decimal IndividualNonBusinessEmploymentAllowancesA { get; set; }
    }

    /// <summary>
    /// The deduction amount element is named A.
    /// </summary>
    public class Deduction
    {
        public string TypeC { get; set; }
        public decimal A { get; set; }
    }

    /// <summary>
    /// Each amount appears only when flagged; an instance with every flag false still writes an
    /// empty SuperannuationContribution element.
    /// </summary>
    public class SuperannuationContribution
    {
        public decimal OrdinaryTimeEarningsA { get; set; }
        [XmlIgnore] public bool OrdinaryTimeEarningsASpecified { get; set; }
        public decimal EmployerReportableA { get; set; }
        [XmlIgnore] public bool EmployerReportableASpecified { get; set; }
        public decimal EmployerContributionsSuperannuationGuaranteeA { get; set; }
        [XmlIgnore] public bool EmployerContributionsSuperannuationGuaranteeASpecified { get; set; }
    }

    /// <summary>
    /// Each of the two amounts needs its flag; with both false the element is written empty.
    /// </summary>
    public class IncomeFringeBenefitsReportable
    {
        public decimal TaxableIncomeFringeBenefitsReportableA { get; set; }
        [XmlIgnore] public bool TaxableIncomeFringeBenefitsReportableASpecified { get; set; }
        public decimal ExemptIncomeFringeBenefitsReportableA { get; set; }
        [XmlIgnore] public bool ExemptIncomeFringeBenefitsReportableASpecified { get; set; }
    }

    public class Onboarding
    {
        public TFND TFND { get; set; }
        public Declaration Declaration { get; set; }
    }

    /// <summary>
    /// The two code strings drop out when null, while the three flags always appear as true or
    /// false.
    /// </summary>
    public class TFND
    {
        public string ResidencyTaxPurposesPersonStatusC { get; set; }
        public string PaymentArrangementPaymentBasisC { get; set; }
        public bool TaxOffsetClaimTaxFreeThresholdI { get; set; }
        public bool IncomeTaxPayAsYouGoWithholdingStudyAndTrainingLoanRepaymentI { get; set; }
        public bool StudentLoanStudentFinancialSupplementSchemeI { get; set; }
    }
}
