namespace Albezo.BusinessServices
{
    /// <summary>
    /// The user interface or service a task tree or assignment is changed from; rules and the locking source depend on it.
    /// </summary>
    public enum UserInterface
    {
        None,
        Classic,
        API,
        MSP,
        PW,
        RMW,
        PPW,
        TimesheetUI,
        WorkPlan,
        ChangeOfWork,
        ProjectPlanning,
        WorkInbox,
        WorkManager,
        WorkProjectsMaintain
    }
}
