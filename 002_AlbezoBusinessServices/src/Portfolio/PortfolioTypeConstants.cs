/*
 * Portfolio type codes: Project is PRO here, unlike PRJ in PortfolioItemTypeConstants, while
 * Portfolio is POR in both.
 */
namespace Albezo.BusinessServices.Portfolio
{
    using System;

    [Serializable]
    public static class PortfolioTypeConstants
    {
        public const string Project = "PRO";
        public const string Portfolio = "POR";
    }
}
