/*
 * Plain data holders for a PAYEVNT0004 submission: a payer record, payee records and per-payee
 * items, with each income stream grouping its own leave, allowance, salary sacrifice, lump sum and
 * termination lists. PayEvnt0004EmpIncomeStreamItem is the only type that composes others, and it
 * starts with an empty view and empty lists, so reading them on a fresh item needs no null check.
 * The other types carry no keys to one another. Most item amounts here are non-nullable decimals,
 * so an unset amount reads 0 rather than null.
 */
using System;
using System.Collections.Generic;

namespace WebApiViewModels.SbrViewModels
{
    // The payer record of a PAYEVNT0004, as the payroll database gives it.
    public class PayEvnt0004View
    {
        public string BmsId { get; set; }
        /// <summary>
        /// PreviousBmsId, like PayeePreviousPayrollID on the payee, sits beside the current id as a
        /// plain string, with no check that it is set or that it differs from the current one.
        /// </summary>
        public string PreviousBmsId { get; set; }
        public string PayerAbn { get; set; }
        public string PayerWpn { get; set; }
        /// <summary>
        /// An int here, unlike the string in PayEvnt0003View, so it defaults to 0, and a code
        /// written "001" is held as 1.
        /// </summary>
        public int PayerBranchCode { get; set; }
        public string PayerOrganisationName { get; set; }
        public string PayerContactName { get; set; }
        public string PayerEmailAddress { get; set; }
        public string PayerBusinessHoursPhoneNumber { get; set; }
        /// <summary>
        /// Of the payer's address, only the postcode and country code are held in this view.
        /// </summary>
        public string PayerPostcode { get; set; }
        public string PayerCountryCode { get; set; }
        public DateTime PayUpdateDate { get; set; }
        /// <summary>
        /// Stored as given: this class holds no payee list to check the count against.
        /// </summary>
        public int PayeeRecordCount { get; set; }
        public DateTime RunDateTimeStamp { get; set; }
        public string SubmissionId { get; set; }
        public bool FullFileReplacementIndicator { get; set; }
        public decimal? PayerTotalPaygwAmount { get; set; }
        public decimal? PayerTotalGrossPaymentsAmount { get; set; }
        /// <summary>
        /// The child support totals are nullable like the other payer totals, so null stays apart
        /// from a reported 0.
        /// </summary>
        public decimal? ChildSupportTotalGarnisheeAmount { get; set; }
        public decimal? ChildSupportTotalDeductionsAmount { get; set; }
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

    // One payee of a PAYEVNT0004 (the PAYEVNTEMP0004 record).
    public class PayEvnt0004EmpView
    {
        public string PayeeTFN { get; set; }
        public string ContractorABN { get; set; }
        public string PayeePayrollID { get; set; }
        public string PayeePreviousPayrollID { get; set; }
        public string PayeeFamilyName { get; set; }
        public string PayeeFirstName { get; set; }
        public string PayeeOtherName { get; set; }
        /// <summary>
        /// The birth date is split the same way as on the PAYEVNT0003 payee: three ints with no
        /// date check, each reading 0 when unset.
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
        public DateTime? PayeeCommencementDate { get; set; }
        public DateTime? PayeeCessationDate { get; set; }
        /// <summary>
        /// These three codes are free text, and no set of valid values is enforced here.
        /// </summary>
        public string EmploymentBasisCode { get; set; }
        public string CessationTypeCode { get; set; }
        public string TaxTreatmentCode { get; set; }
        /// <summary>
        /// Nullable, so a missing offset reads null rather than 0.
        /// </summary>
        public decimal? TaxOffsetAmount { get; set; }
        public DateTime PeriodStartDate { get; set; }
        public DateTime PeriodEndDate { get; set; }
        public bool FinalEventIndicator { get; set; }
    }

    public class PayEvnt0004EmpDeductionItemView
    {
        public string DeductionType { get; set; }
        /// <summary>
        /// Non-nullable, unlike PayEvnt0003EmpDeductionItemView, so an unset amount reads 0m and
        /// cannot be told apart from a zero deduction.
        /// </summary>
        public decimal PayeeDeductionAmount { get; set; }
    }

    public class PayEvnt0004EmpRfbView
    {
        public string RfbExemptionStatusCode { get; set; }
        public decimal PayeeRfbAmount { get; set; }
    }

    public class PayEvnt0004EmpSuperEntitlementYtdView
    {
        public string SuperEntitlementTypeCode { get; set; }
        public decimal SuperEntitlementAmount { get; set; }
    }

    // One income stream of a payee with the amounts reported under it.
    public class PayEvnt0004EmpIncomeStreamItem
    {
        /// <summary>
        /// Initialised at construction, so a new item has an empty view and empty lists. The
        /// setters still accept null, and a caller that assigns null replaces the empty default.
        /// </summary>
        public PayEvnt0004EmpIncomeStreamView PayEvnt0004EmpIncomeStreamView { get; set; } = new PayEvnt0004EmpIncomeStreamView();
        public List<PayEvnt0004EmpPaidLeaveView> PayEvnt0004EmpPaidLeaveViewList { get; set; } = new List<PayEvnt0004EmpPaidLeaveView>();
        public List<PayEvnt0004EmpAllowanceItemView> PayEvnt0004EmpAllowanceItemViewList { get; set; } = new List<PayEvnt0004EmpAllowanceItemView>();
        public List<PayEvnt0004EmpSalarySacrificeView> PayEvnt0004EmpSalarySacrificeViewList { get; set; } = new List<PayEvnt0004EmpSalarySacrificeView>();
        public List<PayEvnt0004EmpLumpSumPaymentView> PayEvnt0004EmpLumpSumPaymentViewList { get; set; } = new List<PayEvnt0004EmpLumpSumPaymentView>();
        public List<PayEvnt0004EmpEtpView> PayEvnt0004EmpEtpViewList { get; set; } = new List<PayEvnt0004EmpEtpView>();
    }

    public class PayEvnt0004EmpIncomeStreamView
    {
        /// <summary>
        /// Every amount in a stream is nullable, so a stream can report GrossAmount 1000m with
        /// OvertimeAmount left null rather than 0.
        /// </summary>
        public string IncomeStreamTypeCode { get; set; }
        public string CountryCode { get; set; }
        public decimal? PaygwAmount { get; set; }
        public decimal? ForeignTaxPaidAmount { get; set; }
        public decimal? ExemptForeignIncomeAmount { get; set; }
        public decimal? GrossAmount { get; set; }
        public decimal? OvertimeAmount { get; set; }
        public decimal? BonusesAndCommissionsAmount { get; set; }
        public decimal? DirectorsFeesAmount { get; set; }
        public decimal? CdepAmount { get; set; }
    }

    public class PayEvnt0004EmpPaidLeaveView
    {
        public string PaidLeaveTypeCode { get; set; }
        public decimal PaidLeavePaymentAmount { get; set; }
    }

    public class PayEvnt0004EmpAllowanceItemView
    {
        public string AllowanceTypeCode { get; set; }
        public string OtherAllowanceTypeDescription { get; set; }
        public decimal PayeeAllowanceAmount { get; set; }
    }

    public class PayEvnt0004EmpSalarySacrificeView
    {
        public string SalarySacrificeTypeCode { get; set; }
        public decimal SalarySacrificeAmount { get; set; }
    }

    public class PayEvnt0004EmpLumpSumPaymentView
    {
        public string LumpSumTypeCode { get; set; }
        /// <summary>
        /// Nullable, so a lump sum can carry no year, while its non-nullable amount reads 0 when
        /// unset.
        /// </summary>
        public int? LumpSumFY { get; set; }
        public decimal LumpSumPaymentAmount { get; set; }
    }

    public class PayEvnt0004EmpEtpView
    {
        /// <summary>
        /// Same members as PayEvnt0003EmpEtpView but a separate type, and here it is held in an
        /// income stream's list rather than standing on its own beside the payee.
        /// </summary>
        public string EtpCode { get; set; }
        public DateTime? PayeeEtpPaymentDate { get; set; }
        public decimal? PayeeTerminationPaymentTaxFreeComponent { get; set; }
        public decimal? PayeeTerminationPaymentTaxableComponent { get; set; }
        public decimal? PayeeTotalEtpPaygwAmount { get; set; }
    }
}
