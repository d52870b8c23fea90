-- Meridian payroll and common database (PostgreSQL).
-- The SBR headers and pay events that SbrConnectLib lodges; the column names are the view models' property names.

create table sbr_header (
    Id serial primary key,
    ServiceType text, Status int, ReceiptId text, PayEventId int, Payload text, Response text, Message text, DetailedMessage text
);

create table pay_event (
    Id serial primary key,
    BmsId text, PreviousBmsId text, PayerAbn text, PayerWpn text, PayerBranchCode text, PayerOrganisationName text, PayerContactName text,
    PayerEmailAddress text, PayerBusinessHoursPhoneNumber text, PayerAddressLine1 text, PayerAddressLine2 text, PayerSuburbOrTown text,
    PayerStateOrTerritory text, PayerPostcode text, PayerCountryCode text, PayUpdateDate timestamp, RunDateTimeStamp timestamp,
    SubmissionId text, FullFileReplacementIndicator boolean, PayerTotalPaygwAmount numeric(14,4), PayerTotalATOGrossPayments numeric(14,4),
    PayerTotalGrossPayments numeric(14,4), ChildSupportTotalGarnisheeAmount numeric(14,4), ChildSupportTotalDeductionsAmount numeric(14,4),
    RpPayerDeclarerIdentifier text, RpPayerDeclarationDate timestamp, RpPayerDeclarationAcceptanceIndicator boolean,
    IntRegisteredAgentAbn text, IntRegisteredAgentNumber text, IntRegisteredAgentContactName text, IntRegisteredAgentEmailAddress text,
    IntRegisteredAgentBusinessHoursPhoneNumber text, IntRegisteredAgentDeclarerIdentifier text, IntRegisteredAgentDeclarationDate timestamp,
    IntRegisteredAgentDeclarationAcceptanceIndicator boolean, StpResponse text
);

create table pay_event_payee (
    Id serial primary key,
    PayEventId int, PayeeTFN text, ContractorABN text, PayeePayrollID text, PayeePreviousPayrollID text, PayeeFamilyName text, PayeeFirstName text,
    PayeeOtherName text, PayeeDayofBirth int, PayeeMonthofBirth int, PayeeYearofBirth int, PayeeAddressLine1 text, PayeeAddressLine2 text,
    PayeeSuburbOrTown text, PayeeStateOrTerritory text, PayeePostcode text, PayeeCountryCode text, PayeeEmailAddress text, PayeePhoneNumber text,
    PayeeCommencementDate timestamp, PayeeCessationDate timestamp, EmploymentBasisCode text, CessationTypeCode text, TaxTreatmentCode text,
    PeriodStartDate timestamp, PeriodEndDate timestamp, FinalEventIndicator boolean,
    InbPayeeGrossPayments numeric(14,4), InbPayeeCdepPaymentAmount numeric(14,4), InbPayeeTotalInbPaygwAmount numeric(14,4), InbPayeeExemptForeignIncomeAmount numeric(14,4),
    PayeeVoluntaryAgreementGrossPayment numeric(14,4), PayeeTotalVoluntaryAgreementPaygwAmount numeric(14,4), PsiPayeeLabourHireGrossPayment numeric(14,4),
    PsiPayeeTotalLabourHirePaygwAmount numeric(14,4), PayeeOtherSpecifiedGrossPayments numeric(14,4), PayeeTotalOtherSpecifiedPaymentsPaygwAmount numeric(14,4),
    PayeeJpdaForeignEmploymentIncomeGrossAmount numeric(14,4), PayeeJpdaForeignEmploymentIncomeForeignTaxPaid numeric(14,4), PayeeTotalFeiJpdaPaygwAmount numeric(14,4),
    PayeeWorkingHolidayMakerGrossPayment numeric(14,4), PayeeWorkingHolidayMakerPaygwAmount numeric(14,4), PayeeGrossPaymentsForeignEmployment numeric(14,4),
    PayeeForeignEmploymentIncomeForeignTaxPaid numeric(14,4), PayeeTotalFeiPaygwAmount numeric(14,4), PayeeLumpSumPaymentAType text, PayeeLumpSumPaymentA numeric(14,4),
    PayeeLumpSumPaymentB numeric(14,4), PayeeLumpSumPaymentD numeric(14,4), PayeeLumpSumPaymentE numeric(14,4), SuperGuaranteeAmount numeric(14,4), OteAmount numeric(14,4),
    ReportableEmployerSuperContribution numeric(14,4), PayeeRfbTaxableAmount numeric(14,4), PayeeRfbExemptAmount numeric(14,4), PayeeTaxOffsetVariationAmount numeric(14,4),
    PayeeStudentLoanIndicator boolean, PayeeTradeSupportLoanIndicator boolean, TfndPayeeResidencyStatus text, TfndPayeeEmploymentTypeCode text,
    TfndPayeeTaxFreeThresholdClaimed boolean, PayeeDeclarationAcceptanceIndicator boolean, PayeeDeclarationDate timestamp
);

create table payee_income_stream (
    Id serial primary key,
    PayeeId int, IncomeStreamTypeCode text, CountryCode text, PaygwAmount numeric(14,4), ForeignTaxPaidAmount numeric(14,4), ExemptForeignIncomeAmount numeric(14,4),
    GrossAmount numeric(14,4), OvertimeAmount numeric(14,4), BonusesAndCommissionsAmount numeric(14,4), DirectorsFeesAmount numeric(14,4), CdepAmount numeric(14,4)
);

create table payee_etp (
    Id serial primary key,
    PayeeId int, IncomeStreamId int, EtpCode text, PayeeEtpPaymentDate timestamp, PayeeTerminationPaymentTaxFreeComponent numeric(14,4),
    PayeeTerminationPaymentTaxableComponent numeric(14,4), PayeeTotalEtpPaygwAmount numeric(14,4)
);

create table payee_allowance (
    Id serial primary key,
    PayeeId int, IncomeStreamId int, AllowanceType text, OtherAllowanceType text, PayeeAllowanceAmount numeric(14,4)
);

create table payee_deduction (
    Id serial primary key,
    PayeeId int, DeductionType text, PayeeDeductionAmount numeric(14,4)
);

create table payee_rfb (
    Id serial primary key,
    PayeeId int, RfbExemptionStatusCode text, PayeeRfbAmount numeric(14,4)
);

create table payee_super_entitlement (
    Id serial primary key,
    PayeeId int, SuperEntitlementTypeCode text, SuperEntitlementAmount numeric(14,4)
);

create table stream_paid_leave (
    Id serial primary key,
    IncomeStreamId int, PaidLeaveTypeCode text, PaidLeavePaymentAmount numeric(14,4)
);

create table stream_salary_sacrifice (
    Id serial primary key,
    IncomeStreamId int, SalarySacrificeTypeCode text, SalarySacrificeAmount numeric(14,4)
);

create table stream_lump_sum (
    Id serial primary key,
    IncomeStreamId int, LumpSumTypeCode text, LumpSumFY int, LumpSumPaymentAmount numeric(14,4)
);

-- The AAG token of the install (Meridian keeps it in its common database).
create table aag_token (Token text);
