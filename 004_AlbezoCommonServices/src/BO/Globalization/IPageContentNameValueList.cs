/*
 * Declares page-content lookups: a list for several ids, or one value by id, optionally with
 * fields.
 */
namespace Albezo.CommonServices.BO.Globalization
{
    public interface IPageContentNameValueList
    {
        PageContentNameValueList GetPageContentStrings(params int[] pageContentId);

        string GetPageContentValue(int pageContentId);

        string GetPageContentValue(int pageContentId, params string[] fields);
    }
}
