/*
 * Maps payroll view models into payload objects ready for XML: GeneratePayEvntPayloadDb builds the
 * payer-level PAYEVNT0003, GeneratePayEvntEmpPayloadDb builds one payee's PAYEVNTEMP0003, and
 * SerializeToString turns either into indented XML text with no declaration. Both generators first
 * round every amount to two decimals with Rounding and write the result back into the caller's
 * view objects, so the views stay changed after the call. Mapping then relies on hasval, which
 * treats null and zero alike as "not supplied". That rule decides whether optional groups are
 * created at all and whether their XmlSerializer "Specified" flags are set. Free-text address
 * lines pass through StripIllegalChars, and identifiers go through inoe plus space removal.
 */
using System;
using System.Collections.Generic;
using WebApiViewModels.SbrViewModels.Ato.PayEvnt;
using WebApiViewModels.SbrViewModels.Ato.PayEvntEmp;
using WebApiViewModels.SbrViewModels;
using System.IO;
using Newtonsoft.Json;
using System.Xml.Serialization;
using System.Xml;

namespace SbrConnectUtilsLib
{
    /// <summary>
    /// Static helper class that holds no state of its own. Its only side effects are the rounding
    /// write-backs into the view objects and list items passed in.
    /// </summary>
    public static class SbrUtils
    {

        /// <summary>
        /// Returns the input with every character outside the whitelist dropped, keeping the order
        /// of the rest. Example: "Café – Unit 5" becomes "Caf  Unit 5", because the accented letter
        /// and the dash are removed while the spaces around the dash stay.
        /// </summary>
        public static string StripIllegalChars(string input)
        {
            // Null comes back as null and "" comes back as "". A whitespace-only string still goes
            // through the loop, and its ordinary spaces survive because space is whitelisted.
            if (string.IsNullOrEmpty(input))
                return input;

            // Single-character class: ASCII letters and digits, space, and the listed punctuation.
            // In a verbatim string "" is one double quote, so the quote mark is allowed, and \\
            // lets a backslash through. Tabs, newlines and all non-ASCII characters do not match.
            var regex = @"[0-9a-zA-Z \.,\?!\(\):;'\|\-_=\\/@#$%\*=&""\[\]|~ `]";
            string output = "";
            foreach (char c in input)
            {
                // Each char is tested on its own as a one-character string, so an unanchored match
                // means that character is in the class. Both halves of a surrogate pair fail, so
                // characters such as emoji disappear completely.
                output += System.Text.RegularExpressions.Regex.IsMatch(c.ToString(), regex, System.Text.RegularExpressions.RegexOptions.CultureInvariant) ? c.ToString() : "";
            }
            return output;

        }

        // data entered or submitted via library or front end must be already valid values per defined data structures.
        // this code maps the input to the C# object and does no checking of the input - the library or front end validate data before submitting the web service request.
           


        public static PAYEVNT0003 GeneratePayEvntPayloadDb(PayEvnt0003View payEvntView, bool isUpdate)
        {
            // Builds the payer (Rp) and optional agent (Int) sections of one payload from a single
            // view. The view must be non-null. When isUpdate is true, the payer totals block is
            // left null, so an update carries identity, contact and declaration data without
            // amounts.
            PAYEVNT0003 output = new PAYEVNT0003();

            //First work out the Rounding, we need to do this before doing the allocation
            payEvntView.PayerTotalPaygwAmount = Rounding(payEvntView.PayerTotalPaygwAmount);
            // Rounding must happen before the Rp block reads these totals, because the rounded
            // values are the ones copied out. Math.Round's default midpoint rule rounds half to
            // even: 1234.565 becomes 1234.56, and 1234.575 becomes 1234.58.
            payEvntView.PayerTotalATOGrossPayments = Rounding(payEvntView.PayerTotalATOGrossPayments);
            payEvntView.PayerTotalGrossPayments = Rounding(payEvntView.PayerTotalGrossPayments);


            // ABN and WPN lose ordinary spaces only, so "12 345 678 901" becomes "12345678901";
            // null or blank values become null. RunDateTimeStamp goes through ToUniversalTime,
            // which treats an Unspecified-kind value as local time. In the totals block, a null or
            // zero total becomes 0.
            output.Rp = new Rp()
            {
                SoftwareInformationBusinessManagementSystemId = payEvntView.BmsId,
                AustralianBusinessNumberId = inoe(payEvntView.PayerAbn) ? null : payEvntView.PayerAbn.Replace(" ", ""),
                WithholdingPayerNumberId = inoe(payEvntView.PayerWpn) ? null : payEvntView.PayerWpn.Replace(" ", ""),
                OrganisationDetailsOrganisationBranchC = payEvntView.PayerBranchCode,
                OrganisationName = new OrganisationName()
                {
                    DetailsOrganisationalNameT = payEvntView.PayerOrganisationName,
                    PersonUnstructuredNameFullNameT = payEvntView.PayerContactName
                },
                ElectronicContact = new ElectronicContact()
                {
                    ElectronicMailAddressT = payEvntView.PayerEmailAddress,
                    TelephoneMinimalN = payEvntView.PayerBusinessHoursPhoneNumber
                },
                AddressDetailsPostal = new AddressDetailsPostal()
                {
                    Line1T = StripIllegalChars(payEvntView.PayerAddressLine1),
                    Line2T = StripIllegalChars(payEvntView.PayerAddressLine2),
                    LocalityNameT = StripIllegalChars(payEvntView.PayerSuburbOrTown),
                    StateOrTerritoryC = payEvntView.PayerStateOrTerritory,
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
                    IncomeTaxAndRemuneration = isUpdate ? null : new IncomeTaxAndRemuneration()
                    {
                        PayAsYouGoWithholdingTaxWithheldA = hasval(payEvntView.PayerTotalPaygwAmount) ? payEvntView.PayerTotalPaygwAmount.Value : 0,
                        TotalGrossPaymentsWithholdingA = hasval(payEvntView.PayerTotalATOGrossPayments) ? payEvntView.PayerTotalATOGrossPayments.Value : 0
                    }
                },
                Declaration = new Declaration()
                {
                    SignatoryIdentifierT = payEvntView.RpPayerDeclarerIdentifier,
                    SignatureD = payEvntView.RpPayerDeclarationDate,
                    StatementAcceptedI = payEvntView.RpPayerDeclarationAcceptanceIndicator
                }
            };

            // The agent section exists only when the agent ABN is non-blank, which makes the inner
            // ABN check always take its second branch. A blank agent number still becomes null
            // inside an otherwise populated section.
            output.Int = inoe(payEvntView.IntRegisteredAgentAbn) ? null : new Int()
            {
                AustralianBusinessNumberId = inoe(payEvntView.IntRegisteredAgentAbn) ? null : payEvntView.IntRegisteredAgentAbn.Replace(" ", ""),
                TaxAgentNumberId = inoe(payEvntView.IntRegisteredAgentNumber) ? null : payEvntView.IntRegisteredAgentNumber.Replace(" ", ""),
                PersonUnstructuredNameFullNameT = payEvntView.IntRegisteredAgentContactName,
                ElectronicContact = new ElectronicContact()
                {
                    ElectronicMailAddressT = payEvntView.IntRegisteredAgentEmailAddress,
                    TelephoneMinimalN = payEvntView.IntRegisteredAgentBusinessHoursPhoneNumber
                },
                Declaration = new Declaration()
                {
                    SignatoryIdentifierT = payEvntView.IntRegisteredAgentDeclarerIdentifier,
                    SignatureD = payEvntView.IntRegisteredAgentDeclarationDate,
                    StatementAcceptedI = payEvntView.IntRegisteredAgentDeclarationAcceptanceIndicator
                }
            };

            return output;
        }

        /// <summary>
        /// True for null, empty, or whitespace-only strings. Every "is this field supplied" test on
        /// text in this class goes through it.
        /// </summary>
        private static bool inoe(string str)
        {
            return string.IsNullOrWhiteSpace(str);
        }

        /// <summary>
        /// False for null and for zero, true otherwise, including negative amounts. Decimal
        /// equality ignores scale, so 0, 0.0 and 0.00 all count as absent. This is why a zero
        /// amount never creates a group or sets a Specified flag.
        /// </summary>
        private static bool hasval(decimal? dec)
        {
            if (dec.HasValue)
            {
                if (dec.Value == 0.00M)
                {
                    return false;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Rounds to two decimal places with the default half-to-even rule: 10.005 becomes 10.00
        /// and 10.015 becomes 10.02. Null passes through unchanged, so later null checks still see
        /// the missing value.
        /// </summary>
        private static decimal? Rounding(decimal? dec)
        {
            if (dec.HasValue)
            {
                return Math.Round((decimal)dec, 2);
            }
            else
            {
                return null;
            }
        }



        /// <summary>
        /// Builds one payee's payload from the payee view and three item lists. All four arguments
        /// must be non-null because Count and the loops read them directly, though the lists may be
        /// empty. Every amount in the view and in each list item is rounded in place before it is
        /// used.
        /// </summary>
        public static PAYEVNTEMP0003 GeneratePayEvntEmpPayloadDb(PayEvnt0003EmpView payEvntEmpView,
                                                                               List<PayEvnt0003EmpEtpView> etps,
                                                                               List<PayEvnt0003EmpAllowanceItemView> allowanceItems,
                                                                               List<PayEvnt0003EmpDeductionItemView> deductionItems)
        {
           

            //First work out the Rounding, we need to do this before doing the allocation as we won't know if all values are populated
            payEvntEmpView.InbPayeeGrossPayments = Rounding(payEvntEmpView.InbPayeeGrossPayments);
            // A tiny amount can vanish here: 0.004 rounds to 0.00, after which hasval treats it as
            // not supplied and any group depending only on it is omitted.
            payEvntEmpView.InbPayeeCdepPaymentAmount = Rounding(payEvntEmpView.InbPayeeCdepPaymentAmount);
            payEvntEmpView.InbPayeeTotalInbPaygwAmount = Rounding(payEvntEmpView.InbPayeeTotalInbPaygwAmount);
            payEvntEmpView.InbPayeeExemptForeignIncomeAmount = Rounding(payEvntEmpView.InbPayeeExemptForeignIncomeAmount);

            payEvntEmpView.PayeeVoluntaryAgreementGrossPayment = Rounding(payEvntEmpView.PayeeVoluntaryAgreementGrossPayment);
            payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount = Rounding(payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount);

            payEvntEmpView.PsiPayeeLabourHireGrossPayment = Rounding(payEvntEmpView.PsiPayeeLabourHireGrossPayment);
            payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount = Rounding(payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount);

            payEvntEmpView.PayeeOtherSpecifiedGrossPayments = Rounding(payEvntEmpView.PayeeOtherSpecifiedGrossPayments);
            payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount = Rounding(payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount);

            payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount = Rounding(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount);
            payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid = Rounding(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid);
            payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount = Rounding(payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount);

            payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment = Rounding(payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment);
            payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount = Rounding(payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount);

            payEvntEmpView.PayeeGrossPaymentsForeignEmployment = Rounding(payEvntEmpView.PayeeGrossPaymentsForeignEmployment);
            payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid = Rounding(payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid);
            payEvntEmpView.PayeeTotalFeiPaygwAmount = Rounding(payEvntEmpView.PayeeTotalFeiPaygwAmount);

            payEvntEmpView.PayeeLumpSumPaymentA = Rounding(payEvntEmpView.PayeeLumpSumPaymentA);
            payEvntEmpView.PayeeLumpSumPaymentB = Rounding(payEvntEmpView.PayeeLumpSumPaymentB);
            payEvntEmpView.PayeeLumpSumPaymentD = Rounding(payEvntEmpView.PayeeLumpSumPaymentD);
            payEvntEmpView.PayeeLumpSumPaymentE = Rounding(payEvntEmpView.PayeeLumpSumPaymentE);

            payEvntEmpView.SuperGuaranteeAmount = Rounding(payEvntEmpView.SuperGuaranteeAmount);
            payEvntEmpView.OteAmount = Rounding(payEvntEmpView.OteAmount);
            payEvntEmpView.ReportableEmployerSuperContribution = Rounding(payEvntEmpView.ReportableEmployerSuperContribution);

            payEvntEmpView.PayeeRfbTaxableAmount = Rounding(payEvntEmpView.PayeeRfbTaxableAmount);
            payEvntEmpView.PayeeRfbExemptAmount = Rounding(payEvntEmpView.PayeeRfbExemptAmount);

            payEvntEmpView.PayeeTaxOffsetVariationAmount = Rounding(payEvntEmpView.PayeeTaxOffsetVariationAmount);

            // The Payee object has to exist before the assignments below, since each of them
            // writes through output.Payee.
            PAYEVNTEMP0003 output = new PAYEVNTEMP0003();

            output.Payee = new Payee();

            // TFN and contractor ABN have spaces removed, and blank values become null. The
            // payroll ID is copied exactly as given.
            output.Payee.Identifiers = new Identifiers()
            {
                TaxFileNumberId = inoe(payEvntEmpView.PayeeTFN) ? null : payEvntEmpView.PayeeTFN.Replace(" ", ""),
                AustralianBusinessNumberId = inoe(payEvntEmpView.ContractorABN) ? null : payEvntEmpView.ContractorABN.Replace(" ", ""),
                EmploymentPayrollNumberId = payEvntEmpView.PayeePayrollID                
            };

            output.Payee.PersonNameDetails = new PersonNameDetails()
            {
                FamilyNameT = payEvntEmpView.PayeeFamilyName,
                GivenNameT = payEvntEmpView.PayeeFirstName,
                OtherGivenNameT = payEvntEmpView.PayeeOtherName
            };

            // The condition simplifies to "day, month or year is positive". Day 0, month 0, year
            // 1980 gives a block holding only BirthY. When all three are zero or negative,
            // PersonDemographicDetails stays null.
            if (!(payEvntEmpView.PayeeDayofBirth <= 0 && payEvntEmpView.PayeeMonthofBirth <= 0) || payEvntEmpView.PayeeYearofBirth > 0)
            {
                output.Payee.PersonDemographicDetails = new PersonDemographicDetails();

                if (payEvntEmpView.PayeeDayofBirth > 0)
                {
                    output.Payee.PersonDemographicDetails.BirthDm = (byte)payEvntEmpView.PayeeDayofBirth;
                    // XmlSerializer writes a value type member only when its matching xxxSpecified
                    // flag is true. So a missing day is left out of the XML rather than written as
                    // 0.
                    output.Payee.PersonDemographicDetails.BirthDmSpecified = true;
                }
                else
                {
                    output.Payee.PersonDemographicDetails.BirthDmSpecified = false;
                }
                if (payEvntEmpView.PayeeMonthofBirth > 0)
                {
                    output.Payee.PersonDemographicDetails.BirthM = (byte)payEvntEmpView.PayeeMonthofBirth;
                    output.Payee.PersonDemographicDetails.BirthMSpecified = true;
                }
                else
                {
                    output.Payee.PersonDemographicDetails.BirthMSpecified = false;
                }
                // The year has no Specified flag here. A year of zero or less leaves BirthY at its
                // default inside an existing block.
                if (payEvntEmpView.PayeeYearofBirth > 0)
                {
                    output.Payee.PersonDemographicDetails.BirthY = (short)payEvntEmpView.PayeeYearofBirth;
                }
            }

            
           
            // State "OTH" or a blank state becomes an empty string rather than null. Postcode
            // "9999" or a blank postcode becomes null. Address lines are filtered through
            // StripIllegalChars, and the country code is copied unchanged.
            output.Payee.AddressDetails = new AddressDetails()
            {
                Line1T = StripIllegalChars(payEvntEmpView.PayeeAddressLine1),
                Line2T = StripIllegalChars(payEvntEmpView.PayeeAddressLine2),
                LocalityNameT = StripIllegalChars(payEvntEmpView.PayeeSuburbOrTown),
                StateOrTerritoryC = (inoe(payEvntEmpView.PayeeStateOrTerritory) || payEvntEmpView.PayeeStateOrTerritory == "OTH") ? "" : payEvntEmpView.PayeeStateOrTerritory,
                PostcodeT = (inoe(payEvntEmpView.PayeePostcode) || payEvntEmpView.PayeePostcode == "9999") ? null : payEvntEmpView.PayeePostcode,
                CountryC = payEvntEmpView.PayeeCountryCode
            };


           
           

            // Left null only when both email and phone are blank. If just one is supplied, both
            // values are still copied, so the other may be null or blank.
            output.Payee.ElectronicContact = (inoe(payEvntEmpView.PayeeEmailAddress) && inoe(payEvntEmpView.PayeePhoneNumber)) ? null : new ElectronicContact()
            {
                ElectronicMailAddressT = payEvntEmpView.PayeeEmailAddress,
                TelephoneMinimalN = payEvntEmpView.PayeePhoneNumber
            };

            // Created when either date is present. With only a cessation date, EmploymentStartD
            // holds DateTime.MinValue and its Specified flag is false, so the start is left out of
            // the XML.
            output.Payee.EmployerConditions = (payEvntEmpView.PayeeCommencementDate != null || payEvntEmpView.PayeeCessationDate != null) ? new EmployerConditions()
            {
                EmploymentStartD = payEvntEmpView.PayeeCommencementDate.GetValueOrDefault(),
                EmploymentStartDSpecified = payEvntEmpView.PayeeCommencementDate != null
            } : null;

            // A non-null cessation date guarantees the block from the previous step exists. The
            // end date is written only when it falls after 1 January 1901; both parts of that
            // parsed literal are 01, so the culture's day/month order cannot change it. An earlier
            // date leaves the block in place with no end date.
            if (payEvntEmpView.PayeeCessationDate != null && payEvntEmpView.PayeeCessationDate > DateTime.Parse("01/01/1901"))
            {
                output.Payee.EmployerConditions.EmploymentEndD = payEvntEmpView.PayeeCessationDate.Value;
                output.Payee.EmployerConditions.EmploymentEndDSpecified = true;
            }

            // This container and its payroll period are always created, whatever amounts are
            // present.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding = new RemunerationIncomeTaxPayAsYouGoWithholding();

            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.PayrollPeriod = new PayrollPeriod()
            {
                StartD = payEvntEmpView.PeriodStartDate,
                EndD = payEvntEmpView.PeriodEndDate,
                PayrollEventFinalI = payEvntEmpView.FinalEventIndicator
            };

            // Created when any of the four amounts is nonzero; a missing member becomes 0.
            // Example: gross 0 with tax withheld 150.00 gives GrossA 0 and TaxWithheldA 150.00.
            // CDEP and exempt foreign income are flagged Specified only when nonzero.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.IndividualNonBusiness =
            (hasval(payEvntEmpView.InbPayeeGrossPayments)
            || hasval(payEvntEmpView.InbPayeeCdepPaymentAmount)
            || hasval(payEvntEmpView.InbPayeeTotalInbPaygwAmount)
            || hasval(payEvntEmpView.InbPayeeExemptForeignIncomeAmount)) ? new IndividualNonBusiness()
            {
                GrossA = (payEvntEmpView.InbPayeeGrossPayments == null) ? 0.0M : payEvntEmpView.InbPayeeGrossPayments.Value,
                CommunityDevelopmentEmploymentProjectA = (payEvntEmpView.InbPayeeCdepPaymentAmount == null) ? 0.00M : payEvntEmpView.InbPayeeCdepPaymentAmount.Value,
                CommunityDevelopmentEmploymentProjectASpecified = hasval(payEvntEmpView.InbPayeeCdepPaymentAmount),
                TaxWithheldA = (!hasval(payEvntEmpView.InbPayeeTotalInbPaygwAmount)) ? 0.0M : payEvntEmpView.InbPayeeTotalInbPaygwAmount.Value,
                ExemptForeignEmploymentIncomeA = (payEvntEmpView.InbPayeeExemptForeignIncomeAmount == null) ? 0.00M : payEvntEmpView.InbPayeeExemptForeignIncomeAmount.Value,
                ExemptForeignEmploymentIncomeASpecified = hasval(payEvntEmpView.InbPayeeExemptForeignIncomeAmount)
            } : null;

            // Follows the same rule as the other payment groups: the group exists only if one of
            // its amounts is nonzero, and an absent amount is written as 0.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.VoluntaryAgreement =
            (hasval(payEvntEmpView.PayeeVoluntaryAgreementGrossPayment)
            || hasval(payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount)) ? new VoluntaryAgreement()
            {
                GrossA = (!hasval(payEvntEmpView.PayeeVoluntaryAgreementGrossPayment)) ? 0.0M : payEvntEmpView.PayeeVoluntaryAgreementGrossPayment.Value,
                TaxWithheldA = (!hasval(payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount)) ? 0.0M : payEvntEmpView.PayeeTotalVoluntaryAgreementPaygwAmount.Value
            } : null;

            // Same rule as above: the group is created when either amount is nonzero, and a
            // missing amount becomes 0.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.LabourHireArrangementPayment =
            (hasval(payEvntEmpView.PsiPayeeLabourHireGrossPayment)
            || hasval(payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount)) ? new LabourHireArrangementPayment()
            {
                GrossA = (!hasval(payEvntEmpView.PsiPayeeLabourHireGrossPayment)) ? 0.0M : payEvntEmpView.PsiPayeeLabourHireGrossPayment.Value,
                TaxWithheldA = (!hasval(payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount)) ? 0.0M : payEvntEmpView.PsiPayeeTotalLabourHirePaygwAmount.Value
            } : null;

            // Same rule as above: the group is created when either amount is nonzero, and a
            // missing amount becomes 0.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.SpecifiedByRegulationPayment =
            (hasval(payEvntEmpView.PayeeOtherSpecifiedGrossPayments)
            || hasval(payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount)) ? new SpecifiedByRegulationPayment()
            {
                GrossA = (!hasval(payEvntEmpView.PayeeOtherSpecifiedGrossPayments)) ? 0.0M : payEvntEmpView.PayeeOtherSpecifiedGrossPayments.Value,
                TaxWithheldA = (!hasval(payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount)) ? 0.0M : payEvntEmpView.PayeeTotalOtherSpecifiedPaymentsPaygwAmount.Value
            } : null;

            // Any of three amounts triggers this group. Note the member name A for the gross
            // amount, which differs from GrossA used elsewhere.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.JointPetroleumDevelopmentAreaPayment =
            (hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount)
            || hasval(payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount)
            || hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid)) ? new JointPetroleumDevelopmentAreaPayment()
            {
                A = (!hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount)) ? 0.0M : payEvntEmpView.PayeeJpdaForeignEmploymentIncomeGrossAmount.Value,
                ForeignWithholdingA = (!hasval(payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid)) ? 0.0M : payEvntEmpView.PayeeJpdaForeignEmploymentIncomeForeignTaxPaid.Value,
                TaxWithheldA = (!hasval(payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount)) ? 0.0M : payEvntEmpView.PayeeTotalFeiJpdaPaygwAmount.Value
            } : null;

            // Same rule as above: the group is created when either amount is nonzero, and a
            // missing amount becomes 0.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.WorkingHolidayMaker =
            (hasval(payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment)
            || hasval(payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount)) ? new WorkingHolidayMaker()
            {
                GrossA = (!hasval(payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment)) ? 0.0M : payEvntEmpView.PayeeWorkingHolidayMakerGrossPayment.Value,
                TaxWithheldA = (!hasval(payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount)) ? 0.0M : payEvntEmpView.PayeeWorkingHolidayMakerPaygwAmount.Value
            } : null;

            // Any of three amounts triggers this group, and each absent amount is written as 0.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.PaymentToForeignResident =
            (hasval(payEvntEmpView.PayeeTotalFeiPaygwAmount)
            || hasval(payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid)
            || hasval(payEvntEmpView.PayeeGrossPaymentsForeignEmployment)) ? new PaymentToForeignResident()
            {
                GrossA = (!hasval(payEvntEmpView.PayeeGrossPaymentsForeignEmployment)) ? 0.0M : payEvntEmpView.PayeeGrossPaymentsForeignEmployment.Value,
                ForeignWithholdingA = (!hasval(payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid)) ? 0.0M : payEvntEmpView.PayeeForeignEmploymentIncomeForeignTaxPaid.Value,
                TaxWithheldA = (!hasval(payEvntEmpView.PayeeTotalFeiPaygwAmount)) ? 0.0M : payEvntEmpView.PayeeTotalFeiPaygwAmount.Value
            } : null;

            //Employment Termination
            EmploymentTerminationPayment[] etpCol = (etps.Count < 1) ? null : new EmploymentTerminationPayment[etps.Count];
            // The array is null for an empty list, and then the loop body never runs, so the null
            // array is never indexed. Otherwise it has one slot per list item, filled in list
            // order using iEtp.
            int iEtp = 0;
            foreach (PayEvnt0003EmpEtpView etpView in etps)
            {
                //First work out the Rounding, we need to do this before doing the allocation as we won't know if all values are populated
                etpView.PayeeTerminationPaymentTaxFreeComponent = Rounding(etpView.PayeeTerminationPaymentTaxFreeComponent);
                etpView.PayeeTerminationPaymentTaxableComponent = Rounding(etpView.PayeeTerminationPaymentTaxableComponent);
                etpView.PayeeTotalEtpPaygwAmount = Rounding(etpView.PayeeTotalEtpPaygwAmount);

                // Rounding has already been applied just above, so the extra Math.Round here
                // leaves the value unchanged.
                etpCol[iEtp] = new EmploymentTerminationPayment()
                {
                    TypeC = etpView.EtpCode,
                    SuperannuationTaxFreeComponentA = Math.Round((!hasval(etpView.PayeeTerminationPaymentTaxFreeComponent)) ? 0.0M : etpView.PayeeTerminationPaymentTaxFreeComponent.Value, 2),
                    SuperannuationEmploymentTerminationTaxableComponentTotalA = (!hasval(etpView.PayeeTerminationPaymentTaxableComponent)) ? 0.0M : etpView.PayeeTerminationPaymentTaxableComponent.Value,
                    TaxWithheldA = (!hasval(etpView.PayeeTotalEtpPaygwAmount)) ? 0.0M : etpView.PayeeTotalEtpPaygwAmount.Value
                };

                // The payment date is set only when supplied; otherwise it keeps the property's
                // default.
                if (etpView.PayeeEtpPaymentDate != null)
                {
                    etpCol[iEtp].PaymentRecordPaymentEffectiveD = etpView.PayeeEtpPaymentDate.Value;
                }
                iEtp++;
            }
            // A null collection here means the payee has no termination payment entries in the
            // XML.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.EmploymentTerminationPaymentCollection = etpCol;

            // Created when any lump sum is nonzero. A is a nested object that exists only for a
            // nonzero amount, and a blank type becomes null. D and E copy any non-null value but
            // are flagged Specified only when nonzero, so a D of 0.00 is held as 0 and left out of
            // the XML.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.UnusedAnnualOrLongServiceLeavePayment =
            (hasval(payEvntEmpView.PayeeLumpSumPaymentA)
            || hasval(payEvntEmpView.PayeeLumpSumPaymentB)
            || hasval(payEvntEmpView.PayeeLumpSumPaymentD)
            || hasval(payEvntEmpView.PayeeLumpSumPaymentE)) ? new UnusedAnnualOrLongServiceLeavePayment()
            {
                LumpSumPaymentA = (hasval(payEvntEmpView.PayeeLumpSumPaymentA)) ? new LumpSumPaymentA()
                {
                    LumpSumAC = (inoe(payEvntEmpView.PayeeLumpSumPaymentAType)) ? null : payEvntEmpView.PayeeLumpSumPaymentAType,
                    LumpSumAA = payEvntEmpView.PayeeLumpSumPaymentA.Value
                } : null,
                LumpSumBA = (hasval(payEvntEmpView.PayeeLumpSumPaymentB)) ? payEvntEmpView.PayeeLumpSumPaymentB.Value : 0.0M,
                LumpSumBASpecified = hasval(payEvntEmpView.PayeeLumpSumPaymentB),
                LumpSumDA = (payEvntEmpView.PayeeLumpSumPaymentD != null) ? payEvntEmpView.PayeeLumpSumPaymentD.Value : 0.0M,
                LumpSumDASpecified = hasval(payEvntEmpView.PayeeLumpSumPaymentD),
                LumpSumEA = (payEvntEmpView.PayeeLumpSumPaymentE != null) ? payEvntEmpView.PayeeLumpSumPaymentE.Value : 0.0M,
                LumpSumEASpecified = hasval(payEvntEmpView.PayeeLumpSumPaymentE)
            } : null;

            // The allowance array follows the same empty-list-gives-null rule as the termination
            // payments. The iEtp counter is reset to 0 and reused as the allowance index.
            Allowance[] alwCol = (allowanceItems.Count < 1) ? null : new Allowance[allowanceItems.Count];
            iEtp = 0;
            foreach (PayEvnt0003EmpAllowanceItemView allowanceItemView in allowanceItems)
            {
                // Rounds each item in place, so the caller's allowance items keep the rounded
                // amount after the call.
                allowanceItemView.PayeeAllowanceAmount = Rounding(allowanceItemView.PayeeAllowanceAmount);

                alwCol[iEtp] = new Allowance()
                {
                    TypeC = allowanceItemView.AllowanceType,
                    OtherAllowanceTypeDe = allowanceItemView.OtherAllowanceType,
                    IndividualNonBusinessEmploymentAllowancesA = (!hasval(allowanceItemView.PayeeAllowanceAmount)) ? 0.0M : allowanceItemView.PayeeAllowanceAmount.Value
                };
                iEtp++;
            }
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.AllowanceCollection = alwCol;

            // The deduction array follows the same empty-list-gives-null rule, and the iEtp
            // counter is reset again for it.
            Deduction[] dedCol = (deductionItems.Count < 1) ? null : new Deduction[deductionItems.Count];
            iEtp = 0;
            foreach (PayEvnt0003EmpDeductionItemView deductionItemView in deductionItems)
            {
                deductionItemView.PayeeDeductionAmount = Rounding(deductionItemView.PayeeDeductionAmount);

                // The amount is read with .Value without a check, so a deduction whose amount is
                // null throws InvalidOperationException. A zero amount is copied as 0.
                dedCol[iEtp] = new Deduction()
                {
                    TypeC = deductionItemView.DeductionType,
                    A = deductionItemView.PayeeDeductionAmount.Value
                };
                iEtp++;
            }
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.DeductionCollection = dedCol;

            // Always created. Ordinary time earnings is always flagged Specified and written as 0
            // when null. The other two amounts are flagged Specified only when nonzero.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.SuperannuationContribution = new SuperannuationContribution()
            {
                OrdinaryTimeEarningsA = payEvntEmpView.OteAmount.GetValueOrDefault(),
                OrdinaryTimeEarningsASpecified = true,
                EmployerReportableA = payEvntEmpView.ReportableEmployerSuperContribution.GetValueOrDefault(),
                EmployerReportableASpecified = hasval(payEvntEmpView.ReportableEmployerSuperContribution),
                EmployerContributionsSuperannuationGuaranteeA = payEvntEmpView.SuperGuaranteeAmount.GetValueOrDefault(),
                EmployerContributionsSuperannuationGuaranteeASpecified = hasval(payEvntEmpView.SuperGuaranteeAmount)
            };

            // Created when either amount is nonzero. Each amount gets its own Specified flag, so a
            // zero exempt amount next to a nonzero taxable amount is left out.
            output.Payee.RemunerationIncomeTaxPayAsYouGoWithholding.IncomeFringeBenefitsReportable =
            (hasval(payEvntEmpView.PayeeRfbTaxableAmount) || hasval(payEvntEmpView.PayeeRfbExemptAmount)) ? new IncomeFringeBenefitsReportable()
            {
                TaxableIncomeFringeBenefitsReportableA = payEvntEmpView.PayeeRfbTaxableAmount.GetValueOrDefault(),
                TaxableIncomeFringeBenefitsReportableASpecified = hasval(payEvntEmpView.PayeeRfbTaxableAmount),
                ExemptIncomeFringeBenefitsReportableA = payEvntEmpView.PayeeRfbExemptAmount.GetValueOrDefault(),
                ExemptIncomeFringeBenefitsReportableASpecified = hasval(payEvntEmpView.PayeeRfbExemptAmount)
            } : null;

            // Nullable indicators count only when explicitly true; null and false both give false.
            bool studentLoanIndicator = (payEvntEmpView.PayeeStudentLoanIndicator == true);
            bool tradeSpsLoanIndicator = (payEvntEmpView.PayeeTradeSupportLoanIndicator == true);

            // Created when residency status or employment type is non-blank. The repayment flag is
            // the OR of both loan indicators, while the student-loan flag follows only its own
            // indicator. Example: student false and trade support true give repayment true and
            // student-loan false.
            TFND tfnd = (!inoe(payEvntEmpView.TfndPayeeResidencyStatus) || !inoe(payEvntEmpView.TfndPayeeEmploymentTypeCode)) ? new TFND()
            {
                ResidencyTaxPurposesPersonStatusC = payEvntEmpView.TfndPayeeResidencyStatus,
                PaymentArrangementPaymentBasisC = payEvntEmpView.TfndPayeeEmploymentTypeCode,
                TaxOffsetClaimTaxFreeThresholdI = (payEvntEmpView.TfndPayeeTaxFreeThresholdClaimed == true),
                IncomeTaxPayAsYouGoWithholdingStudyAndTrainingLoanRepaymentI = studentLoanIndicator || tradeSpsLoanIndicator,
                StudentLoanStudentFinancialSupplementSchemeI = (payEvntEmpView.PayeeStudentLoanIndicator == true)
            } : null;

            // The declaration and Onboarding section exist only together with TFND. Without TFND,
            // Onboarding is never assigned.
            Declaration declaration = null;
            if (tfnd != null)
            {
                declaration = new Declaration()
                {
                    StatementAcceptedI = (payEvntEmpView.PayeeDeclarationAcceptanceIndicator == true)
                };

                // The signature date is set only when supplied. Acceptance is true only when the
                // indicator is explicitly true.
                if (payEvntEmpView.PayeeDeclarationDate != null)
                {
                    declaration.SignatureD = payEvntEmpView.PayeeDeclarationDate.Value;
                }

                output.Payee.Onboarding = new Onboarding()
                {
                    TFND = tfnd,
                    Declaration = declaration
                };
            }
            return output;
        }


        /// <summary>
        /// Serializes value as the given type into indented XML with no XML declaration, using ns
        /// for namespace prefixes. A new XmlSerializer is created on every call. The text is read
        /// from the StringWriter after Serialize returns, inside both using blocks.
        /// </summary>
        public static string SerializeToString(Type type, Object value, XmlSerializerNamespaces ns)
        {
            XmlSerializer serializer = new XmlSerializer(type);
            XmlWriterSettings settings = new XmlWriterSettings();
            
            settings.Indent = true;
            settings.OmitXmlDeclaration = true;
            using (StringWriter textWriter = new StringWriter())
            {
                using (XmlWriter xmlWriter = XmlWriter.Create(textWriter, settings))
                {
                    serializer.Serialize(xmlWriter, value, ns);
                    return textWriter.ToString();
                }
            }

            
        }
    }
}
