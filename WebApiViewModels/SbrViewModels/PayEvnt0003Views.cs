/*
 * Plain data holders for a PAYEVNT0003 submission: one payer record, payee records, and per-payee
 * termination, allowance and deduction items. The types hold no references to one another, so
 * whatever builds a submission has to pair each item with its payee and each payee with the payer.
 * Each member is a bare getter and setter with no checks, so every value arrives exactly as it was
 * set. Nullable amounts and flags can say "not given" apart from zero or false, while the
 * non-nullable dates, counts and flags fall back to their type defaults when left unset.
 */
using System;

namespace WebApiViewModels.SbrViewModels
{
    // The payer record of a PAYEVNT0003, as the payroll database gives it.
    public class PayEvnt0003View
    {
        public string BmsId { get; set; }
        public string PayerAbn { get; set; }
        public string PayerWpn { get; set; }
        /// <summary>
        /// PayerBranchCode is text here, so "001" keeps its leading zeros, whereas the PAYEVNT0004
        /// payer holds the branch code as an int.
        /// </summary>
        public string PayerBranchCode { get; set; }
        public string PayerOrganisationName { get; set; }
        public string PayerContactName { get; set; }
        public string PayerEmailAddress { get; set; }
        public string PayerBusinessHoursPhoneNumber { get; set; }
        public string PayerAddressLine1 { get; set; }
        public string PayerAddressLine2 { get; set; }
        public string PayerSuburbOrTown { get; set; }
        public string PayerStateOrTerritory { get; set; }
        public string PayerPostcode { get; set; }
        public string PayerCountryCode { get; set; }
        /// <summary>
        /// Non-nullable, so an unset date reads DateTime.MinValue rather than null, and the same
        /// holds for RunDateTimeStamp and both declaration dates below.
        /// </summary>
        public DateTime PayUpdateDate { get; set; }
        /// <summary>
        /// Only a stored number: this class holds no payee list, so nothing here ties it to how
        /// many PayEvnt0003EmpView records go with the payer.
        /// </summary>
        public int PayeeRecordCount { get; set; }
        public DateTime RunDateTimeStamp { get; set; }
        public string SubmissionId { get; set; }
        public bool FullFileReplacementIndicator { get; set; }
        /// <summary>
        /// The three payer totals are nullable, so null means no total was set, which stays
        /// distinct from 0m, a reported zero.
        /// </summary>
        public decimal? PayerTotalPaygwAmount { get; set; }
        public decimal? PayerTotalATOGrossPayments { get; set; }
        public decimal? PayerTotalGrossPayments { get; set; }
        public string RpPayerDeclarerIdentifier { get; set; }
        public DateTime RpPayerDeclarationDate { get; set; }
        public bool RpPayerDeclarationAcceptanceIndicator { get; set; }
        public string IntRegisteredAgentAbn { get; set; }
        public string IntRegisteredAgentNumber { get; set; }
        public string IntRegisteredAgentContactName { get; set; }
        public string IntRegisteredAgentEmailAddress { get; set; }
        public string IntRegisteredAgentBusinessHoursPhoneNumber { get; set; }
        public string IntRegisteredAgentDeclarerIdentifier { get; set; }
        public DateTime IntRegisteredAgentDeclarationDate { get; set; }
        public bool IntRegisteredAgentDeclarationAcceptanceIndicator { get; set; }
    }

    // One payee of a PAYEVNT0003 (the PAYEVNTEMP0003 record).
    public class PayEvnt0003EmpView
    {
        public string PayeeTFN { get; set; }
        public string ContractorABN { get; set; }
        public string PayeePayrollID { get; set; }
        public string PayeeFamilyName { get; set; }
        public string PayeeFirstName { get; set; }
        public string PayeeOtherName { get; set; }
        /// <summary>
        /// The birth date is three ints with no check that they form a real date, so day 31, month
        /// 2 and year 1990 are accepted, and an unset part reads 0.
        /// </summary>
        public int PayeeDayofBirth { get; set; }
        public int PayeeMonthofBirth { get; set; }
        public int PayeeYearofBirth { get; set; }
        public string PayeeAddressLine1 { get; set; }
        public string PayeeAddressLine2 { get; set; }
        public string PayeeSuburbOrTown { get; set; }
        public string PayeeStateOrTerritory { get; set; }
        public string PayeePostcode { get; set; }
        public string PayeeCountryCode { get; set; }
        public string PayeeEmailAddress { get; set; }
        public string PayeePhoneNumber { get; set; }
        /// <summary>
        /// Nullable, unlike PeriodStartDate and PeriodEndDate below, so a payee with no
        /// commencement or cessation can carry null, while the period dates read DateTime.MinValue
        /// when unset.
        /// </summary>
        public DateTime? PayeeCommencementDate { get; set; }
        public DateTime? PayeeCessationDate { get; set; }
        public DateTime PeriodStartDate { get; set; }
        public DateTime PeriodEndDate { get; set; }
        public bool FinalEventIndicator { get; set; }
        public decimal? InbPayeeGrossPayments { get; set; }
        public decimal? InbPayeeCdepPaymentAmount { get; set; }
        public decimal? InbPayeeTotalInbPaygwAmount { get; set; }
        public decimal? InbPayeeExemptForeignIncomeAmount { get; set; }
        public decimal? PayeeVoluntaryAgreementGrossPayment { get; set; }
        public decimal? PayeeTotalVoluntaryAgreementPaygwAmount { get; set; }
        public decimal? PsiPayeeLabourHireGrossPayment { get; set; }
        public decimal? PsiPayeeTotalLabourHirePaygwAmount { get; set; }
        public decimal? PayeeOtherSpecifiedGrossPayments { get; set; }
        public decimal? PayeeTotalOtherSpecifiedPaymentsPaygwAmount { get; set; }
        public decimal? PayeeJpdaForeignEmploymentIncomeGrossAmount { get; set; }
        public decimal? PayeeJpdaForeignEmploymentIncomeForeignTaxPaid { get; set; }
        public decimal? PayeeTotalFeiJpdaPaygwAmount { get; set; }
        public decimal? PayeeWorkingHolidayMakerGrossPayment { get; set; }
        public decimal? PayeeWorkingHolidayMakerPaygwAmount { get; set; }
        public decimal? PayeeGrossPaymentsForeignEmployment { get; set; }
        public decimal? PayeeForeignEmploymentIncomeForeignTaxPaid { get; set; }
        public decimal? PayeeTotalFeiPaygwAmount { get; set; }
        public string PayeeLumpSumPaymentAType { get; set; }
        public decimal? PayeeLumpSumPaymentA { get; set; }
        public decimal? PayeeLumpSumPaymentB { get; set; }
        public decimal? PayeeLumpSumPaymentD { get; set; }
        public decimal? PayeeLumpSumPaymentE { get; set; }
        public decimal? SuperGuaranteeAmount { get; set; }
        public decimal? OteAmount { get; set; }
        public decimal? ReportableEmployerSuperContribution { get; set; }
        public decimal? PayeeRfbTaxableAmount { get; set; }
        public decimal? PayeeRfbExemptAmount { get; set; }
        public decimal? PayeeTaxOffsetVariationAmount { get; set; }
        /// <summary>
        /// These are three-state flags, so null stays distinct from false and "not stated" is kept
        /// apart from "no".
        /// </summary>
        public bool? PayeeStudentLoanIndicator { get; set; }
        public bool? PayeeTradeSupportLoanIndicator { get; set; }
        public string TfndPayeeResidencyStatus { get; set; }
        public string TfndPayeeEmploymentTypeCode { get; set; }
        public bool? TfndPayeeTaxFreeThresholdClaimed { get; set; }
        public bool? PayeeDeclarationAcceptanceIndicator { get; set; }
        public DateTime? PayeeDeclarationDate { get; set; }
    }

    /// <summary>
    /// One termination payment carrying no payee key of its own. It has the same members as
    /// PayEvnt0004EmpEtpView, but as a separate type one cannot be assigned to the other.
    /// </summary>
    public class PayEvnt0003EmpEtpView
    {
        public string EtpCode { get; set; }
        public DateTime? PayeeEtpPaymentDate { get; set; }
        public decimal? PayeeTerminationPaymentTaxFreeComponent { get; set; }
        public decimal? PayeeTerminationPaymentTaxableComponent { get; set; }
        public decimal? PayeeTotalEtpPaygwAmount { get; set; }
    }

    /// <summary>
    /// OtherAllowanceType is a free-text field beside AllowanceType, and the amount is nullable, so
    /// an item may carry no amount at all.
    /// </summary>
    public class PayEvnt0003EmpAllowanceItemView
    {
        public string AllowanceType { get; set; }
        public string OtherAllowanceType { get; set; }
        public decimal? PayeeAllowanceAmount { get; set; }
    }

    /// <summary>
    /// Unlike PayEvnt0004EmpDeductionItemView, the amount here is nullable, so an unset amount
    /// reads null rather than 0.
    /// </summary>
    public class PayEvnt0003EmpDeductionItemView
    {
        public string DeductionType { get; set; }
        public decimal? PayeeDeductionAmount { get; set; }
    }
}

namespace WebApiViewModels.SbrViewModels
{
    // The caller's progress log.
    public delegate void progressLogsHandler(string message);
}
