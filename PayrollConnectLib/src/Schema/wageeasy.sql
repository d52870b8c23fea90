-- WageEasy payroll database (SQLite file).
-- The SBR headers and pay events that SbrConnectLib lodges; the column names are the view models' property names.

create table sbr_header (
    Id integer primary key,
    ServiceType text, Status int, ReceiptId text, PayEventId int, Payload text, Response text, Message text, DetailedMessage text
);

create table pay_event (
    Id integer primary key,
    BmsId text, PreviousBmsId text, PayerAbn text, PayerWpn text, PayerBranchCode text, PayerOrganisationName text, PayerContactName text,
    PayerEmailAddress text, PayerBusinessHoursPhoneNumber text, PayerAddressLine1 text, PayerAddressLine2 text, PayerSuburbOrTown text,
    PayerStateOrTerritory text, PayerPostcode text, PayerCountryCode text, PayUpdateDate datetime, RunDateTimeStamp datetime,
    SubmissionId text, FullFileReplacementIndicator boolean, PayerTotalPaygwAmount numeric, PayerTotalATOGrossPayments numeric,
    PayerTotalGrossPayments numeric, ChildSupportTotalGarnisheeAmount numeric, ChildSupportTotalDeductionsAmount numeric,
    RpPayerDeclarerIdentifier text, RpPayerDeclarationDate datetime, RpPayerDeclarationAcceptanceIndicator boolean,
    IntRegisteredAgentAbn text, IntRegisteredAgentNumber text, IntRegisteredAgentContactName text, IntRegisteredAgentEmailAddress text,
    IntRegisteredAgentBusinessHoursPhoneNumber text, IntRegisteredAgentDeclarerIdentifier text, IntRegisteredAgentDeclarationDate datetime,
    IntRegisteredAgentDeclarationAcceptanceIndicator boolean, StpResponse text
);

create table pay_event_payee (
    Id integer primary key,
    PayEventId int, PayeeTFN text, ContractorABN text, PayeePayrollID text, PayeePreviousPayrollID text, PayeeFamilyName text, PayeeFirstName text,
    PayeeOtherName text, PayeeDayofBirth int, PayeeMonthofBirth int, PayeeYearofBirth int, PayeeAddressLine1 text, PayeeAddressLine2 text,
    PayeeSuburbOrTown text, PayeeStateOrTerritory text, PayeePostcode text, PayeeCountryCode text, PayeeEmailAddress text, PayeePhoneNumber text,
    PayeeCommencementDate datetime, PayeeCessationDate datetime, EmploymentBasisCode text, CessationTypeCode text, TaxTreatmentCode text,
    PeriodStartDate datetime, PeriodEndDate datetime, FinalEventIndicator boolean,
    InbPayeeGrossPayments numeric, InbPayeeCdepPaymentAmount numeric, InbPayeeTotalInbPaygwAmount numeric, InbPayeeExemptForeignIncomeAmount numeric,
    PayeeVoluntaryAgreementGrossPayment numeric, PayeeTotalVoluntaryAgreementPaygwAmount numeric, PsiPayeeLabourHireGrossPayment numeric,
    PsiPayeeTotalLabourHirePaygwAmount numeric, PayeeOtherSpecifiedGrossPayments numeric, PayeeTotalOtherSpecifiedPaymentsPaygwAmount numeric,
    PayeeJpdaForeignEmploymentIncomeGrossAmount numeric, PayeeJpdaForeignEmploymentIncomeForeignTaxPaid numeric, PayeeTotalFeiJpdaPaygwAmount numeric,
    PayeeWorkingHolidayMakerGrossPayment numeric, PayeeWorkingHolidayMakerPaygwAmount numeric, PayeeGrossPaymentsForeignEmployment numeric,
    PayeeForeignEmploymentIncomeForeignTaxPaid numeric, PayeeTotalFeiPaygwAmount numeric, PayeeLumpSumPaymentAType text, PayeeLumpSumPaymentA numeric,
    PayeeLumpSumPaymentB numeric, PayeeLumpSumPaymentD numeric, PayeeLumpSumPaymentE numeric, SuperGuaranteeAmount numeric, OteAmount numeric,
    ReportableEmployerSuperContribution numeric, PayeeRfbTaxableAmount numeric, PayeeRfbExemptAmount numeric, PayeeTaxOffsetVariationAmount numeric,
    PayeeStudentLoanIndicator boolean, PayeeTradeSupportLoanIndicator boolean, TfndPayeeResidencyStatus text, TfndPayeeEmploymentTypeCode text,
    TfndPayeeTaxFreeThresholdClaimed boolean, PayeeDeclarationAcceptanceIndicator boolean, PayeeDeclarationDate datetime
);

create table payee_income_stream (
    Id integer primary key,
    PayeeId int, IncomeStreamTypeCode text, CountryCode text, PaygwAmount numeric, ForeignTaxPaidAmount numeric, ExemptForeignIncomeAmount numeric,
    GrossAmount numeric, OvertimeAmount numeric, BonusesAndCommissionsAmount numeric, DirectorsFeesAmount numeric, CdepAmount numeric
);

create table payee_etp (
    Id integer primary key,
    PayeeId int, IncomeStreamId int, EtpCode text, PayeeEtpPaymentDate datetime, PayeeTerminationPaymentTaxFreeComponent numeric,
    PayeeTerminationPaymentTaxableComponent numeric, PayeeTotalEtpPaygwAmount numeric
);

create table payee_allowance (
    Id integer primary key,
    PayeeId int, IncomeStreamId int, AllowanceType text, OtherAllowanceType text, PayeeAllowanceAmount numeric
);

create table payee_deduction (
    Id integer primary key,
    PayeeId int, DeductionType text, PayeeDeductionAmount numeric
);

create table payee_rfb (
    Id integer primary key,
    PayeeId int, RfbExemptionStatusCode text, PayeeRfbAmount numeric
);

create table payee_super_entitlement (
    Id integer primary key,
    PayeeId int, SuperEntitlementTypeCode text, SuperEntitlementAmount numeric
);

create table stream_paid_leave (
    Id integer primary key,
    IncomeStreamId int, PaidLeaveTypeCode text, PaidLeavePaymentAmount numeric
);

create table stream_salary_sacrifice (
    Id integer primary key,
    IncomeStreamId int, SalarySacrificeTypeCode text, SalarySacrificeAmount numeric
);

create table stream_lump_sum (
    Id integer primary key,
    IncomeStreamId int, LumpSumTypeCode text, LumpSumFY int, LumpSumPaymentAmount numeric
);

-- The AAG token of the install (Meridian keeps it in its common database).
create table aag_token (Token text);
