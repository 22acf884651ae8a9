using System;
using Csla.Core;

namespace Albezo.BusinessServices.Task
{
    /// <summary>
    /// The page content ids a rules loader reads (BusinessRulesLoaderCommand.Execute).
    /// </summary>
    [Serializable]
    public class PageContentColumnNameList : MobileList<string>
    {
    }
}
