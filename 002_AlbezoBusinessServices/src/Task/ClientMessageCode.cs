namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// Sources of the codes the task rules report.
    /// </summary>
    public static class ClientMessageCode
    {
        public enum ExceptionSource
        {
            TaskBLLException = -4101
        }
    }
}
