// Builds a PAYEVNT0003 and one PAYEVNTEMP0003 from a small view and prints their XML.
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using SbrConnectUtilsLib;
using WebApiViewModels.SbrViewModels;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;

// The payer values are as a payroll database would hold them: a spaced ABN, a lower-case country
// code and amounts with a third decimal. The printed XML shows how the generator handles each.
var payer = new PayEvnt0003View
{
    BmsId = "EXAMPLE-BMS", PayerAbn = "12 345 678 901", PayerOrganisationName = "Example Pty Ltd", PayerPostcode = "2000",
    PayerCountryCode = "au", PayUpdateDate = DateTime.Today, PayeeRecordCount = 1, RunDateTimeStamp = DateTime.Now,
    SubmissionId = Guid.NewGuid().ToString(), PayerTotalPaygwAmount = 250.004M, PayerTotalATOGrossPayments = 1200.456M,
    RpPayerDeclarerIdentifier = "Jane Payer", RpPayerDeclarationDate = DateTime.Today, RpPayerDeclarationAcceptanceIndicator = true
};
// One payee with its pay period; its amounts match the payer totals.
var payee = new PayEvnt0003EmpView
{
    PayeeTFN = "123 456 782", PayeePayrollID = "E001", PayeeFamilyName = "Citizen", PayeeFirstName = "John",
    PayeeDayofBirth = 1, PayeeMonthofBirth = 2, PayeeYearofBirth = 1990, PayeeAddressLine1 = "1 George St",
    PayeeSuburbOrTown = "Sydney", PayeeStateOrTerritory = "NSW", PayeePostcode = "2000", PayeeCountryCode = "au",
    PeriodStartDate = DateTime.Today.AddDays(-13), PeriodEndDate = DateTime.Today,
    InbPayeeGrossPayments = 1200.456M, InbPayeeTotalInbPaygwAmount = 250.004M, OteAmount = 1200.46M, SuperGuaranteeAmount = 138.05M
};

// Mapping the empty prefix to the empty namespace stops XmlSerializer from writing the xsi and xsd
// declarations on the root element.
var ns = new XmlSerializerNamespaces();
ns.Add("", "");
// The second argument is false; in SbrUtilsPAYEVNT0004.GeneratePayEvntPayloadDb, true at this
// position drops the payer totals.
Console.WriteLine(SbrUtils.SerializeToString(typeof(PAYEVNT0003), SbrUtils.GeneratePayEvntPayloadDb(payer, false), ns));
// Empty ETP, allowance and deduction lists give a payee record without those items.
Console.WriteLine(SbrUtils.SerializeToString(typeof(PAYEVNTEMP0003), SbrUtils.GeneratePayEvntEmpPayloadDb(payee,
    new List<PayEvnt0003EmpEtpView>(), new List<PayEvnt0003EmpAllowanceItemView>(), new List<PayEvnt0003EmpDeductionItemView>()), ns));
