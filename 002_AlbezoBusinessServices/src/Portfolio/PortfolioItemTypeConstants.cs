/*
 * Defines the string codes that mark a portfolio item as a project or a portfolio.
 */
namespace Albezo.BusinessServices.Portfolio
{
    using System;

    [Serializable]
    public static class PortfolioItemTypeConstants
    {
        public const string Project = "PRJ";
        public const string Portfolio = "POR";
    }
}
