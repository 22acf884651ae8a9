/*
 * Maps UI purposes to Material Design Icons class names. Each name is a static read-only property
 * that returns a fixed "mdi-" string, which a view can place on an icon element. The property name
 * gives the purpose and the string gives the glyph, so several properties share one glyph.
 * Changing a string affects every caller of that property. Many entries use the outline form of a
 * glyph, while others such as Circle, Alarm and Currency use the filled or only form.
 */
namespace Albezo.CommonServices.ProfileConfiguration
{
    public class Icons
    {
        /// <summary>
        /// Account returns the filled glyph and AccountOutline its outline form, so pick by
        /// property name, since the strings differ only by the -outline suffix.
        /// </summary>
        public static string Account { get { return "mdi-account"; } }
        public static string AccountOutline { get { return "mdi-account-outline"; } }
        public static string Alarm { get { return "mdi-alarm"; } }
        public static string Attention { get { return "mdi-alert-circle-outline"; } }
        public static string Bell { get { return "mdi-bell-outline"; } }
        public static string BookmarkOutline { get { return "mdi-bookmark-outline"; } }
        /// <summary>
        /// BoxAlert and BoxClose use square-framed glyphs, unlike Attention and Close, which use
        /// circle-framed ones.
        /// </summary>
        public static string BoxAlert { get { return "mdi-alert-box-outline"; } }
        public static string BoxClose { get { return "mdi-close-box-outline"; } }
        public static string Calendar { get { return "mdi-calendar-month-outline"; } }
        public static string CalendarRange { get { return "mdi-calendar-range-outline"; } }
        public static string CashCheck { get { return "mdi-cash-check"; } }
        public static string CashRemove { get { return "mdi-cash-remove"; } }
        /// <summary>
        /// Check maps to the marked-checkbox glyph, not a bare check mark.
        /// </summary>
        public static string Check { get { return "mdi-checkbox-marked-outline"; } }
        public static string Circle { get { return "mdi-circle"; } }
        public static string CircleOutline { get { return "mdi-circle-outline"; } }
        public static string City { get { return "mdi-city-variant-outline"; } }
        public static string Close { get { return "mdi-close-circle-outline"; } }
        public static string Currency { get { return "mdi-currency-usd"; } }
        public static string DeleteAction { get { return "mdi-trash-can-outline"; } }
        /// <summary>
        /// DisabledBell returns the same string as Bell, so the two render identically unless a
        /// caller styles them differently.
        /// </summary>
        public static string DisabledBell { get { return "mdi-bell-outline"; } }
        public static string Dropdown { get { return "mdi-chevron-down"; } }
        /// <summary>
        /// Each approval entry has its own glyph: expense reports use cash-multiple, invoices use
        /// receipt and time uses timetable.
        /// </summary>
        public static string ExpenseReportApprove { get { return "mdi-cash-multiple"; } }
        public static string FileDocument { get { return "mdi-file-document-outline"; } }
        public static string FileReplace { get { return "mdi-file-replace-outline"; } }
        public static string FileTable { get { return "mdi-file-table-outline"; } }
        public static string FileTree { get { return "mdi-file-tree"; } }
        public static string Filter { get { return "mdi-filter-outline"; } }
        public static string Information { get { return "mdi-information-outline"; } }
        public static string InvoiceApprove { get { return "mdi-receipt"; } }
        public static string KnowledgeItem { get { return "mdi-book-outline"; } }
        /// <summary>
        /// Magnify is the plain magnifier, while Search returns the feature-search outline glyph.
        /// </summary>
        public static string Magnify { get { return "mdi-magnify"; } }
        public static string Margin { get { return "mdi-margin"; } }
        public static string OpenInNew { get { return "mdi-open-in-new"; } }
        public static string Pencil { get { return "mdi-pencil-outline"; } }
        public static string PencilPlus { get { return "mdi-pencil-plus-outline"; } }
        public static string People { get { return "mdi-account-multiple-outline"; } }
        public static string RadioMarked { get { return "mdi-radiobox-marked"; } }
        public static string Request { get { return "mdi-lifebuoy"; } }
        public static string Search { get { return "mdi-feature-search-outline"; } }
        public static string SupportItem { get { return "mdi-vector-link"; } }
        public static string TextBox { get { return "mdi-text-box-outline"; } }
        public static string TimeApprove { get { return "mdi-timetable"; } }
        public static string VerticalDots { get { return "mdi-dots-vertical"; } }
        public static string VerticalDotsCircle { get { return "mdi-dots-vertical-circle-outline"; } }
        public static string View { get { return "mdi-view-compact-outline"; } }
        public static string Workflow { get { return "mdi-vector-polyline"; } }
        public static string WorkflowAction { get { return "mdi-vector-polyline-edit"; } }
        /// <summary>
        /// WorkflowShowDialog returns the same string as Workflow, and only WorkflowAction uses the
        /// edit variant.
        /// </summary>
        public static string WorkflowShowDialog { get { return "mdi-vector-polyline"; } }
        /// <summary>
        /// The critical and noncritical workforce planning entries differ only by the alert mark on
        /// the badge glyph.
        /// </summary>
        public static string WorkforcePlanningCritical { get { return "mdi-badge-account-alert-outline"; } }
        public static string WorkforcePlanningNoncritical { get { return "mdi-badge-account-outline"; } }
    }
}
