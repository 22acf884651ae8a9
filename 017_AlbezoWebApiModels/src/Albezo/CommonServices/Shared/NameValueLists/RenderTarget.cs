namespace Albezo.CommonServices.Shared.NameValueLists
{
    /// <summary>
    /// Where a menu item or link opens. SectionItem stores RenderTarget and TabletRenderTarget as
    /// bytes, which ContainerNameValueList casts to this type; the migrations give the items that
    /// open a route (URL null) 1, Angular, as the shell does for the timesheet route.
    /// </summary>
    public enum RenderTarget
    {
        AlbezoAPP,
        Angular,
        Center,
        Classic,
        CurrentWindow,
        Dialog,
        FocusBar,
        Frame,
        IFrame,
        MediumWindow,
        Modal,
        NewBrowserWindow,
        NewDashboard,
        NewWindow,
        ParentWindow,
        Popup,
        Right,
        SameWindow,
        Window,
        WindowCurrent,
        WindowOpen
    }
}
