/*
 * Small view classes, each naming an entity by its key and, in several cases, by a status text.
 * The status fields are strings, not enums, so any text is accepted and no set of values is
 * checked here. Where a view has a matching status update view, the two hold the same key and
 * status under separate types, so one cannot be passed where the other is expected.
 */
using System;

// View models of the suite's web API.
// Each view holds the members the client reads and the key and filter fields its routes name.
namespace WebApiViewModels.ViewModels
{
    public class UserTypeView
    {
        public int UserTypeId { get; set; }
    }

    public class UserView
    {
        public Guid UserGuid { get; set; }
        public string UserName { get; set; }
    }

    public class ChangeEmployeeView
    {
        public int ChangeEmployeeId { get; set; }
        /// <summary>
        /// Free text, so "Pending" and "pending" are two different values to an ordinal string
        /// comparison.
        /// </summary>
        public string ChangeStatus { get; set; }
    }

    public class ChangeEmployeeImmediateView
    {
        public int ChangeEmployeeImmediateId { get; set; }
    }

    public class ChangeEmployeeStatusUpdateView
    {
        public int ChangeEmployeeId { get; set; }
        public string ChangeStatus { get; set; }
    }

    public class ClientServerConnectionView
    {
        public int ClientServerConnectionId { get; set; }
    }

    public class LeavePlanningView
    {
        public int LeavePlanningId { get; set; }
        public string LeavePlanningStatus { get; set; }
    }

    public class LeavePlanningStatusUpdateView
    {
        public int LeavePlanningId { get; set; }
        public string LeavePlanningStatus { get; set; }
    }

    public class LeaveApplicationView
    {
        public int LeaveApplicationId { get; set; }
        public string ChangeStatus { get; set; }
        public string ReferenceNumber { get; set; }
        /// <summary>
        /// Nullable, so an application with no termination date carries null, and PickedUp defaults
        /// to false.
        /// </summary>
        public DateTime? TerminationDate { get; set; }
        public bool PickedUp { get; set; }
    }

    public class LeaveApplicationStatusUpdateView
    {
        public int LeaveApplicationId { get; set; }
        public string ChangeStatus { get; set; }
    }

    public class LeaveHistoryStatusUpdateView
    {
        /// <summary>
        /// Keyed by the leave application id rather than by a history id of its own, and it updates
        /// PickedUp instead of a status text.
        /// </summary>
        public int LeaveApplicationId { get; set; }
        public bool PickedUp { get; set; }
    }

    public class MifDataView
    {
        public int MifDataId { get; set; }
        public string MifDataStatus { get; set; }
    }

    public class MifDataStatusUpdateView
    {
        public int MifDataId { get; set; }
        public string MifDataStatus { get; set; }
    }

    public class OnBoardingView
    {
        public int OnBoardingId { get; set; }
    }

    public class LookupView
    {
        public int LookupId { get; set; }
        public string Type { get; set; }
        public string Code { get; set; }
    }

    public class ServiceInfoView
    {
        /// <summary>
        /// The only string key among these views, and DatabaseId is text as well.
        /// </summary>
        public string ServiceInfoId { get; set; }
        public string DatabaseId { get; set; }
        /// <summary>
        /// Versions are held as text with no format imposed, so ordinal string order puts "10.0"
        /// before "9.0".
        /// </summary>
        public string MinPayrollVer { get; set; }
        public string MinServiceVer { get; set; }
    }

    public class NotificationView
    {
        public int NotificationId { get; set; }
    }

    public class CustomerView
    {
        public Guid CustomerGuid { get; set; }
    }

    public class PayrollDatabaseView
    {
        public Guid DatabaseGuid { get; set; }
    }

    public class VersionView
    {
        public int VersionId { get; set; }
    }

    public class LeaveReasonView
    {
        public int LeaveReasonId { get; set; }
    }

    public class UserDefinedFieldView
    {
        public int UserDefinedFieldId { get; set; }
    }

    public class PayFrequencyView
    {
        public int PayFrequencyId { get; set; }
    }

    public class PublicHolidayView
    {
        public int PublicHolidayId { get; set; }
    }

    public class WorkPatternView
    {
        public int WorkPatternId { get; set; }
    }

    public class EmployeeWorkPatternView
    {
        public int EmployeeWorkPatternId { get; set; }
    }

    public class TimesheetBatchView
    {
        public int TimesheetBatchId { get; set; }
        /// <summary>
        /// The batch carries both an int key and ExternalBatchId, a separate text id, and neither
        /// is checked against the other.
        /// </summary>
        public string ExternalBatchId { get; set; }
        public string Status { get; set; }
    }

    public class TimesheetEmployeeView
    {
        public int TimesheetEmployeeId { get; set; }
        /// <summary>
        /// Nullable, so it reads null when no int batch key is set, while ExternalBatchId can still
        /// hold text.
        /// </summary>
        public int? BatchId { get; set; }
        public string ExternalBatchId { get; set; }
    }

    public class TimesheetBatchStatusUpdateView
    {
        public int TimesheetBatchId { get; set; }
        public string Status { get; set; }
    }

    public class AnnualisedSalImportHeaderView
    {
        public int AnnualisedSalImportHeaderId { get; set; }
        public string AnnualisedSalImportHeaderStatus { get; set; }
    }

    public class AnnualisedSalImportHeaderStatusUpdateView
    {
        public int AnnualisedSalImportHeaderId { get; set; }
        public string AnnualisedSalImportHeaderStatus { get; set; }
    }

    public class SessionLogView
    {
        public int SessionLogId { get; set; }
        public string UserName { get; set; }
        public string PayrollDbToken { get; set; }
        /// <summary>
        /// Non-nullable, so an unset date reads DateTime.MinValue, and IsError defaults to false.
        /// </summary>
        public DateTime Date { get; set; }
        public bool IsError { get; set; }
    }

    public class TeamView
    {
        public int TeamId { get; set; }
    }

    public class MembershipView
    {
        public int MembershipId { get; set; }
    }
}
