/*
 * Builds the object graphs for a payroll event submission from view models: one payer-level
 * PAYEVNT0004 per event and one PAYEVNTEMP0004 per payee, plus a helper that turns any such object
 * into indented XML text with no declaration. Both builders round money amounts to two decimal
 * places and write the rounded values back into the views they were given, so callers see the
 * changed values afterwards. Blank optional text becomes null, spaces are removed from identifier
 * numbers, and nullable numbers and dates set a paired ...Specified flag, which XmlSerializer uses
 * to decide whether to write that element. The methods are static, keep no state between calls and
 * can be called in any order.
 */
namespace SbrConnectUtilsLib
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Xml;
    using System.Xml.Serialization;
    using WebApiViewModels.SbrViewModels;
    using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004;
    using WebApiViewModels.SbrViewModels.Ato.PayEvnt0004Emp;
    using RegularExpressions = System.Text.RegularExpressions;


    /// <summary>
    /// Static helpers only; all input arrives as parameters and all output is returned or written
    /// back into those parameters.
    /// </summary>
    public static class SbrUtilsPAYEVNT0004
    {
        /// <summary>
        /// Keeps each character of the input that is in the allowed set and drops the rest, keeping
        /// the order; "Unit 3/12 Café Rd" becomes "Unit 3/12 Caf Rd". Letters are ASCII only, and
        /// tabs and line breaks are dropped while plain spaces are kept.
        /// </summary>
        public static string StripIllegalChars(string input)
        {
            // Null and empty input come back unchanged, so a null address line stays null rather
            // than becoming an empty string.
            if (!string.IsNullOrEmpty(input))
            {
                // Allowable Character Set;  Letters (Alphanumeric), Digits, and/or the allowed punctuation:.(full stop), , (comma), "(quote), !(exclamation mark), ?(question mark) [ regex \? ], ~(tilde), ((left parenthesis), )(right parenthesis), :(colon), ;(semicolon), '(single quote), space, |, -, _, =,  \ /, @, #, $, %, *, = & " [ ] | ~ ` (Check whether the Character is an allowable Character)
                const string allowPattern =
                    @"[0-9a-zA-Z \.,\?!\(\):;'\|\-_=\\/@#$%\*=&""\[\]|~ `]";
                var output = "";
                foreach (var c in input)
                {
                    // Each character is tested on its own as a one-character string, so the
                    // unanchored pattern acts as a simple membership test on the character class.
                    output += RegularExpressions.Regex.IsMatch(c.ToString(), allowPattern, RegularExpressions.RegexOptions.CultureInvariant)
                        ? c.ToString()
                        : "";
                }
                return output;
            }
            return input;
        }

        /// <summary>
        /// True for null, empty or whitespace-only text; the builders use it to turn blank optional
        /// values into null.
        /// </summary>
        private static bool inoe(string str)
        {
            return string.IsNullOrWhiteSpace(str);
        }

        /// <summary>
        /// Treats both null and an exact zero as no value, so 0.00 counts the same as a missing
        /// amount.
        /// </summary>
        private static bool hasval(decimal? dec)
        {
            return dec.HasValue && dec.Value != decimal.Zero;
        }

        /// <summary>
        /// Null passes through as null. decimal.Round with two places uses banker's rounding by
        /// default, so 2.345 becomes 2.34 and 2.355 becomes 2.36.
        /// </summary>
        private static decimal? Rounding(decimal? dec)
        {
            if (dec.HasValue)
            {
                return decimal.Round(dec.Value, 2);
            }

            return null;
        }

        /// <summary>
        /// A new XmlSerializer is created for the given type on every call. The given namespaces
        /// are used for the output, which is indented and has no XML declaration; the
        /// StringWriter's text is returned.
        /// </summary>
        public static string SerializeToString(Type type, Object value, XmlSerializerNamespaces ns)
        {
            var xs = new XmlSerializer(type);
            var xws = new XmlWriterSettings
            {
                Indent = true,
                OmitXmlDeclaration = true
            };
            using (var strw = new StringWriter())
            using (var xw = XmlWriter.Create(strw, xws))
            {
                xs.Serialize(xw, value, ns);
                return strw.ToString();
            }
        }
        /// <summary>
        /// Rounds the payer totals in place on the view, then maps the view onto the Rp block and,
        /// when a registered agent ABN is present, onto the Int block. When isUpdate is true the
        /// totals block is left out.
        /// </summary>
        public static PAYEVNT0004 GeneratePayEvntPayloadDb(PayEvnt0004View payEvntView, bool isUpdate)
        {
            var payEvnt0004 = new PAYEVNT0004();

            // All four rounded totals are written back to the caller's view before mapping, so the
            // view holds the same two-place values that go into the payload.
            payEvntView.PayerTotalPaygwAmount = Rounding(payEvntView.PayerTotalPaygwAmount);
            payEvntView.PayerTotalGrossPaymentsAmount = Rounding(payEvntView.PayerTotalGrossPaymentsAmount);
            payEvntView.ChildSupportTotalGarnisheeAmount = Rounding(payEvntView.ChildSupportTotalGarnisheeAmount);
            payEvntView.ChildSupportTotalDeductionsAmount = Rounding(payEvntView.ChildSupportTotalDeductionsAmount);

            payEvnt0004.Rp = new Rp
            {
                SoftwareInformationBusinessManagementSystemId = payEvntView.BmsId,
                AustralianBusinessNumberId = inoe(payEvntView.PayerAbn) ? null : payEvntView.PayerAbn.Replace(" ", ""),
                WithholdingPayerNumberId = inoe(payEvntView.PayerWpn) ? null : payEvntView.PayerWpn.Replace(" ", ""),
                PreviousSoftwareInformationBusinessManagementSystemId = inoe(payEvntView.PreviousBmsId) ? null : payEvntView.PreviousBmsId,
                OrganisationDetailsOrganisationBranchC = payEvntView.PayerBranchCode.ToString(),
                OrganisationName = new OrganisationName
                {
                    DetailsOrganisationalNameT = payEvntView.PayerOrganisationName,
                    PersonUnstructuredNameFullNameT = payEvntView.PayerContactName
                },
                ElectronicContact = new ElectronicContact
                {
                    ElectronicMailAddressT = payEvntView.PayerEmailAddress,
                    TelephoneMinimalN = payEvntView.PayerBusinessHoursPhoneNumber
                },
                AddressDetailsPostal = new AddressDetailsPostal
                {
                    PostcodeT = payEvntView.PayerPostcode,
                    CountryC = payEvntView.PayerCountryCode
                },
                Payroll = new Payroll
                {
                    PaymentRecordTransactionD = payEvntView.PayUpdateDate,
                    InteractionRecordCt = payEvntView.PayeeRecordCount,
                    MessageTimestampGenerationDt = payEvntView.RunDateTimeStamp.ToUniversalTime(),
                    InteractionTransactionId = payEvntView.SubmissionId,
                    AmendmentI = payEvntView.FullFileReplacementIndicator,
                    IncomeTaxAndRemuneration = isUpdate ? null : new IncomeTaxAndRemuneration
                    {
                        PayAsYouGoWithholdingTaxWithheldA = payEvntView.PayerTotalPaygwAmount ?? decimal.Zero,
                        TotalGrossPaymentsWithholdingA = payEvntView.PayerTotalGrossPaymentsAmount ?? decimal.Zero
                    }
                },
                Declaration = new Declaration
                {
                    SignatoryIdentifierT = payEvntView.RpPayerDeclarerIdentifier,
                    SignatureD = payEvntView.RpPayerDeclarationDate,
                    StatementAcceptedI = payEvntView.RpPayerDeclarationAcceptanceIndicator
                }
            };

            // The whole intermediary block depends on the agent ABN alone. Inside it the ABN test
            // always passes, so the ABN is always set there, while the agent number may still be
            // null.
            payEvnt0004.Int = inoe(payEvntView.IntRegisteredAgentAbn) ? null : new Int
            {
                AustralianBusinessNumberId = inoe(payEvntView.IntRegisteredAgentAbn) ? null : payEvntView.IntRegisteredAgentAbn.Replace(" ", ""),
                TaxAgentNumberId = inoe(payEvntView.IntRegisteredAgentNumber) ? null : payEvntView.IntRegisteredAgentNumber.Replace(" ", ""),
                PersonUnstructuredNameFullNameT = payEvntView.IntRegisteredAgentContactName,
                ElectronicContact = new ElectronicContact
                {
                    ElectronicMailAddressT = payEvntView.IntRegisteredAgentEmailAddress,
                    TelephoneMinimalN = payEvntView.IntRegisteredAgentBusinessHoursPhoneNumber
                },
                Declaration = new Declaration
                {
                    SignatoryIdentifierT = payEvntView.IntRegisteredAgentDeclarerIdentifier,
                    SignatureD = payEvntView.IntRegisteredAgentDeclarationDate,
                    StatementAcceptedI = payEvntView.IntRegisteredAgentDeclarationAcceptanceIndicator
                }
            };

            return payEvnt0004;
        }

        /// <summary>
        /// Builds one payee record. Every list parameter and every nested list in each income
        /// stream must be non-null, because Count is read before each loop. Each empty list gives a
        /// null collection; otherwise an array of the same size is filled in list order. Amounts
        /// are rounded in place on the input items.
        /// </summary>
        public static PAYEVNTEMP0004 GeneratePayEvntEmpPayloadDb(PayEvnt0004EmpView payEvntEmpView,
            List<PayEvnt0004EmpDeductionItemView> payEvnt0004EmpDeductionItemList,
            List<PayEvnt0004EmpRfbView> payEvnt0004EmpRfbList,
            List<PayEvnt0004EmpSuperEntitlementYtdView> payEvnt0004EmpSuperEntitlementYtdList,
            List<PayEvnt0004EmpIncomeStreamItem> payEvnt0004EmpIncomeStreamList)
        {
            var pe0004 = new PAYEVNTEMP0004 {Payee = new Payee()};

            // TFN and contractor ABN lose their spaces and become null when blank; the payroll ID
            // is passed through as given.
            pe0004.Payee.Identifiers = new Identifiers
            {
                TaxFileNumberId = inoe(payEvntEmpView.PayeeTFN) ? null : payEvntEmpView.PayeeTFN.Replace(" ", ""),
                AustralianBusinessNumberId = inoe(payEvntEmpView.ContractorABN) ? null : payEvntEmpView.ContractorABN.Replace(" ", ""),
                EmploymentPayrollNumberId = payEvntEmpView.PayeePayrollID,
                PreviousPayrollIDEmploymentPayrollNumberId = inoe(payEvntEmpView.PayeePreviousPayrollID) ? null : payEvntEmpView.PayeePreviousPayrollID
            };
            pe0004.Payee.PersonNameDetails = new PersonNameDetails
            {
                FamilyNameT = payEvntEmpView.PayeeFamilyName,
                GivenNameT = payEvntEmpView.PayeeFirstName,
                OtherGivenNameT = payEvntEmpView.PayeeOtherName // Not Required
            };
            // The birth block is created only when at least one part is above zero, and each part
            // sets its own flag. For example, day 0, month 7 and year 1980 writes month and year
            // but no day.
            if (payEvntEmpView.PayeeDayofBirth > 0 || payEvntEmpView.PayeeMonthofBirth > 0 || payEvntEmpView.PayeeYearofBirth > 0)
            {
                pe0004.Payee.PersonDemographicDetailsBirth = new PersonDemographicDetailsBirth(); // Not Required
                if (payEvntEmpView.PayeeDayofBirth > 0)
                {
                    pe0004.Payee.PersonDemographicDetailsBirth.Dm = payEvntEmpView.PayeeDayofBirth;
                    pe0004.Payee.PersonDemographicDetailsBirth.DmSpecified = true;
                }
                else
                    pe0004.Payee.PersonDemographicDetailsBirth.DmSpecified = false;

                if (payEvntEmpView.PayeeMonthofBirth > 0)
                {
                    pe0004.Payee.PersonDemographicDetailsBirth.M = payEvntEmpView.PayeeMonthofBirth;
                    pe0004.Payee.PersonDemographicDetailsBirth.MSpecified = true;
                }
                else
                    pe0004.Payee.PersonDemographicDetailsBirth.MSpecified = false;

                if (payEvntEmpView.PayeeYearofBirth > 0)
                {
                    pe0004.Payee.PersonDemographicDetailsBirth.Y = payEvntEmpView.PayeeYearofBirth;
                    pe0004.Payee.PersonDemographicDetailsBirth.YSpecified = true;
                }
                else
                    pe0004.Payee.PersonDemographicDetailsBirth.YSpecified = false;
            }
            // Free-text lines go through StripIllegalChars. A blank or "OTH" state becomes an
            // empty string, not null. A blank or "9999" postcode becomes null.
            pe0004.Payee.AddressDetails = new AddressDetails
            {
                Line1T = StripIllegalChars(payEvntEmpView.PayeeAddressLine1),
                Line2T = StripIllegalChars(payEvntEmpView.PayeeAddressLine2), // Not Required
                LocalityNameT = StripIllegalChars(payEvntEmpView.PayeeSuburbOrTown),
                StateOrTerritoryC = inoe(payEvntEmpView.PayeeStateOrTerritory) || payEvntEmpView.PayeeStateOrTerritory == "OTH" ? 
                    "" : payEvntEmpView.PayeeStateOrTerritory,
                PostcodeT = inoe(payEvntEmpView.PayeePostcode) || payEvntEmpView.PayeePostcode == "9999" ? 
                    null : payEvntEmpView.PayeePostcode,
                CountryC = payEvntEmpView.PayeeCountryCode
            };
            // The contact block is left out only when both email and phone are blank; if either is
            // present, the other is passed through as given, even when blank.
            pe0004.Payee.ElectronicContact = inoe(payEvntEmpView.PayeeEmailAddress) && inoe(payEvntEmpView.PayeePhoneNumber) ? null : // Not Required
                new ElectronicContact
                {
                    ElectronicMailAddressT = payEvntEmpView.PayeeEmailAddress,
                    TelephoneMinimalN = payEvntEmpView.PayeePhoneNumber
                };


            // The start date and tax offset are flagged as present whenever they are non-null; the
            // tax offset is not rounded. Blank basis, cessation and treatment codes become null.
            pe0004.Payee.EmployerConditions = new EmployerConditions
            {
                EmploymentStartD = payEvntEmpView.PayeeCommencementDate,
                EmploymentStartDSpecified = payEvntEmpView.PayeeCommencementDate != null,
                PaymentBasisC = inoe(payEvntEmpView.EmploymentBasisCode) ? null : payEvntEmpView.EmploymentBasisCode, // Not Required
                CessationTypeC = inoe(payEvntEmpView.CessationTypeCode) ? null : payEvntEmpView.CessationTypeCode, // Not Required
                TaxTreatmentC = inoe(payEvntEmpView.TaxTreatmentCode) ? null : payEvntEmpView.TaxTreatmentCode, // Not Required
                TaxOffsetClaimTotalA = payEvntEmpView.TaxOffsetAmount, // Not Required
                TaxOffsetClaimTotalASpecified = payEvntEmpView.TaxOffsetAmount != null // Not Required
            };
            // An end date is written only when a cessation date exists and is after 1 January
            // 1901; otherwise the end date fields are left untouched. The literal "01/01/1901"
            // reads the same in day-first and month-first cultures, so DateTime.Parse gives the
            // same date under either culture.
            if (payEvntEmpView.PayeeCessationDate != null && payEvntEmpView.PayeeCessationDate > DateTime.Parse("01/01/1901"))
            {
                pe0004.Payee.EmployerConditions.EmploymentEndD = (DateTime) payEvntEmpView.PayeeCessationDate; // Not Required
                pe0004.Payee.EmployerConditions.EmploymentEndDSpecified = true;
            }

            // The remuneration array is sized to the number of income streams, or null when there
            // are none. ri is the write position in it as the loop below fills it.
            pe0004.Payee.PayrollPeriod = new PayrollPeriod
            {
                StartD = payEvntEmpView.PeriodStartDate,
                EndD = payEvntEmpView.PeriodEndDate,
                RemunerationPayrollEventFinalI = payEvntEmpView.FinalEventIndicator,

                RemunerationCollection = payEvnt0004EmpIncomeStreamList.Count < 1 ? null :
                new Remuneration[payEvnt0004EmpIncomeStreamList.Count]
            };
            var ri = 0;
            foreach (var iv in payEvnt0004EmpIncomeStreamList)
            {
                // Only these four stream amounts are rounded. Overtime, bonuses, directors' fees
                // and CDEP amounts are passed on unrounded.
                iv.PayEvnt0004EmpIncomeStreamView.PaygwAmount =
                    Rounding(iv.PayEvnt0004EmpIncomeStreamView.PaygwAmount);
                iv.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount =
                    Rounding(iv.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount);
                iv.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount =
                    Rounding(iv.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount);
                iv.PayEvnt0004EmpIncomeStreamView.GrossAmount =
                    Rounding(iv.PayEvnt0004EmpIncomeStreamView.GrossAmount);

                // li is the write position in each nested array. It is reset to zero before each
                // nested list, because all five lists share it within one income stream.
                var li = 0;
                var paidLeave = iv.PayEvnt0004EmpPaidLeaveViewList.Count < 1 ? null :
                    new PaidLeave[iv.PayEvnt0004EmpPaidLeaveViewList.Count];
                foreach (var ie in iv.PayEvnt0004EmpPaidLeaveViewList)
                {
                    // These item amounts are plain decimals, so decimal.Round is called directly
                    // instead of the nullable Rounding helper.
                    ie.PaidLeavePaymentAmount = decimal.Round(ie.PaidLeavePaymentAmount, 2);
                    paidLeave[li++] = new PaidLeave
                    {
                        TypeC = ie.PaidLeaveTypeCode, // Not Required
                        PaymentA = ie.PaidLeavePaymentAmount // Not Required
                    };
                }

                li = 0;
                var allowance = iv.PayEvnt0004EmpAllowanceItemViewList.Count < 1 ? null :
                    new Allowance[iv.PayEvnt0004EmpAllowanceItemViewList.Count];
                foreach (var ie in iv.PayEvnt0004EmpAllowanceItemViewList)
                {
                    ie.PayeeAllowanceAmount = decimal.Round(ie.PayeeAllowanceAmount, 2);
                    allowance[li++] = new Allowance
                    {
                        TypeC = ie.AllowanceTypeCode, // Not Required
                        OtherAllowanceTypeDe = ie.OtherAllowanceTypeDescription, // Not Required
                        EmploymentAllowancesA = ie.PayeeAllowanceAmount // Not Required
                    };
                }

                li = 0;
                var salarySacrifice = iv.PayEvnt0004EmpSalarySacrificeViewList.Count < 1 ? null :
                    new SalarySacrifice[iv.PayEvnt0004EmpSalarySacrificeViewList.Count];
                foreach (var ie in iv.PayEvnt0004EmpSalarySacrificeViewList)
                {
                    ie.SalarySacrificeAmount = decimal.Round(ie.SalarySacrificeAmount, 2);
                    salarySacrifice[li++] = new SalarySacrifice
                    {
                        TypeC = ie.SalarySacrificeTypeCode, // Not Required
                        PaymentA = ie.SalarySacrificeAmount // Not Required
                    };
                }

                li = 0;
                var lumpSum = iv.PayEvnt0004EmpLumpSumPaymentViewList.Count < 1 ? null :
                    new LumpSum[iv.PayEvnt0004EmpLumpSumPaymentViewList.Count];
                foreach (var ie in iv.PayEvnt0004EmpLumpSumPaymentViewList)
                {
                    ie.LumpSumPaymentAmount = decimal.Round(ie.LumpSumPaymentAmount, 2);
                    // The financial year is flagged as present only when the lump sum item has
                    // one.
                    lumpSum[li++] = new LumpSum
                    {
                        TypeC = ie.LumpSumTypeCode, // Not Required
                        FinancialY = ie.LumpSumFY,
                        FinancialYSpecified = ie.LumpSumFY.HasValue,
                        PaymentsA = ie.LumpSumPaymentAmount  // Not Required
                    };
                }

                li = 0;
                var employeeTerminationPayment = iv.PayEvnt0004EmpEtpViewList.Count < 1 ? null :
                    new EmploymentTerminationPayment[iv.PayEvnt0004EmpEtpViewList.Count];
                foreach (var ie in iv.PayEvnt0004EmpEtpViewList)
                {
                    // The three ETP amounts are nullable and go through Rounding, so a missing
                    // component stays null and its Specified flag below is false.
                    ie.PayeeTerminationPaymentTaxableComponent =
                        Rounding(ie.PayeeTerminationPaymentTaxableComponent);
                    ie.PayeeTerminationPaymentTaxFreeComponent =
                        Rounding(ie.PayeeTerminationPaymentTaxFreeComponent);
                    ie.PayeeTotalEtpPaygwAmount = Rounding(ie.PayeeTotalEtpPaygwAmount);
                    // A missing ETP payment date becomes the default value of its type, and no
                    // Specified flag is set for it.
                    employeeTerminationPayment[li++] = new EmploymentTerminationPayment
                    {
                        IncomeTaxPayAsYouGoWithholdingTypeC = ie.EtpCode, // Not Required
                        IncomeD = ie.PayeeEtpPaymentDate.GetValueOrDefault(), // Not Required
                        IncomeTaxFreeA = ie.PayeeTerminationPaymentTaxFreeComponent, // Not Required
                        IncomeTaxFreeASpecified = ie.PayeeTerminationPaymentTaxFreeComponent != null, // Not Required
                        IncomeTaxableA = ie.PayeeTerminationPaymentTaxableComponent, // Not Required
                        IncomeTaxableASpecified = ie.PayeeTerminationPaymentTaxableComponent != null, // Not Required
                        IncomePayAsYouGoWithholdingA = ie.PayeeTotalEtpPaygwAmount, // Not Required
                        IncomePayAsYouGoWithholdingASpecified = ie.PayeeTotalEtpPaygwAmount != null, // Not Required
                    };
                }

                // Each income stream becomes one Remuneration. The nested collections built above
                // are attached here, and each is null when its source list was empty. Because
                // presence is judged by null, an amount of zero is still flagged as present and
                // written.
                pe0004.Payee.PayrollPeriod.RemunerationCollection[ri++] = new Remuneration
                {
                    IncomeStreamTypeC = iv.PayEvnt0004EmpIncomeStreamView.IncomeStreamTypeCode,
                    AddressDetailsCountryC = inoe(iv.PayEvnt0004EmpIncomeStreamView.CountryCode)
                        ? null
                        : iv.PayEvnt0004EmpIncomeStreamView.CountryCode, // Not Required
                    IncomeTaxPayAsYouGoWithholdingTaxWithheldA =
                        iv.PayEvnt0004EmpIncomeStreamView.PaygwAmount, // Not Required
                    IncomeTaxPayAsYouGoWithholdingTaxWithheldASpecified =
                        iv.PayEvnt0004EmpIncomeStreamView.PaygwAmount != null, // Not Required
                    IncomeTaxForeignWithholdingA =
                        iv.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount, // Not Required
                    IncomeTaxForeignWithholdingASpecified =
                        iv.PayEvnt0004EmpIncomeStreamView.ForeignTaxPaidAmount != null, // Not Required
                    IndividualNonBusinessExemptForeignEmploymentIncomeA =
                        iv.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount, // Not Required
                    IndividualNonBusinessExemptForeignEmploymentIncomeASpecified =
                        iv.PayEvnt0004EmpIncomeStreamView.ExemptForeignIncomeAmount != null, // Not Required
                    GrossA = iv.PayEvnt0004EmpIncomeStreamView.GrossAmount, // Not Required
                    GrossASpecified = iv.PayEvnt0004EmpIncomeStreamView.GrossAmount != null, // Not Required
                    OvertimePaymentA = iv.PayEvnt0004EmpIncomeStreamView.OvertimeAmount, // Not Required
                    OvertimePaymentASpecified = iv.PayEvnt0004EmpIncomeStreamView.OvertimeAmount != null, // Not Required
                    GrossBonusesAndCommissionsA =
                        iv.PayEvnt0004EmpIncomeStreamView.BonusesAndCommissionsAmount, // Not Required
                    GrossBonusesAndCommissionsASpecified =
                        iv.PayEvnt0004EmpIncomeStreamView.BonusesAndCommissionsAmount != null, // Not Required
                    GrossDirectorsFeesA = iv.PayEvnt0004EmpIncomeStreamView.DirectorsFeesAmount, // Not Required
                    GrossDirectorsFeesASpecified =
                        iv.PayEvnt0004EmpIncomeStreamView.DirectorsFeesAmount != null, // Not Required
                    IndividualNonBusinessCommunityDevelopmentEmploymentProjectA =
                        iv.PayEvnt0004EmpIncomeStreamView.CdepAmount, // Not Required
                    IndividualNonBusinessCommunityDevelopmentEmploymentProjectASpecified =
                        iv.PayEvnt0004EmpIncomeStreamView.CdepAmount != null, // Not Required
                    PaidLeaveCollection = paidLeave, // Not Required
                    AllowanceCollection = allowance, // Not Required
                    SalarySacrificeCollection = salarySacrifice, // Not Required
                    LumpSumCollection = lumpSum, // Not Required
                    EmploymentTerminationPaymentCollection = employeeTerminationPayment // Not Required
                };
            }

            // ri is reused as the write position for the deduction array. The remuneration loop
            // has finished filling its own array by this point.
            ri = 0;
            var deduction = payEvnt0004EmpDeductionItemList.Count < 1 ? null :
                new Deduction[payEvnt0004EmpDeductionItemList.Count];
            foreach (var ie in payEvnt0004EmpDeductionItemList)
            {
                // Deduction amounts are rounded in place on the caller's items before they are
                // copied.
                ie.PayeeDeductionAmount = decimal.Round(ie.PayeeDeductionAmount, 2);
                deduction[ri++] = new Deduction
                {
                    RemunerationTypeC = ie.DeductionType, // Not Required
                    RemunerationA = ie.PayeeDeductionAmount // Not Required
                };
            }
            pe0004.Payee.PayrollPeriod.DeductionCollection = deduction;

            ri = 0;
            // Super entitlement items are handled the same way: the array is null when the list is
            // empty, and each amount is rounded to two places in place before it is copied.
            var superEntitlement = payEvnt0004EmpSuperEntitlementYtdList.Count < 1 ? null :
                new SuperannuationContribution[payEvnt0004EmpSuperEntitlementYtdList.Count];
            foreach (var ie in payEvnt0004EmpSuperEntitlementYtdList)
            {
                ie.SuperEntitlementAmount = decimal.Round(ie.SuperEntitlementAmount, 2);
                superEntitlement[ri++] = new SuperannuationContribution
                {
                    EntitlementTypeC = ie.SuperEntitlementTypeCode, // Not Required
                    EmployerContributionsYearToDateA = ie.SuperEntitlementAmount // Not Required
                };
            }
            pe0004.Payee.PayrollPeriod.SuperannuationContributionCollection = superEntitlement;

            ri = 0;
            // Reportable fringe benefit items follow the same pattern. Each amount is rounded in
            // place, and the exemption code is passed through as given.
            var rfb = payEvnt0004EmpRfbList.Count < 1 ? null :
                new IncomeFringeBenefitsReportable[payEvnt0004EmpRfbList.Count];
            foreach (var ie in payEvnt0004EmpRfbList)
            {
                ie.PayeeRfbAmount = decimal.Round(ie.PayeeRfbAmount, 2);
                rfb[ri++] = new IncomeFringeBenefitsReportable
                {
                    FringeBenefitsReportableExemptionC = ie.RfbExemptionStatusCode, // Not Required
                    A = ie.PayeeRfbAmount // Not Required
                };
            }
            pe0004.Payee.PayrollPeriod.IncomeFringeBenefitsReportableCollection = rfb;

            // The returned payee graph can be passed to SerializeToString with its type to produce
            // the XML text.
            return pe0004;
        }
    }
}
