namespace Albezo.BusinessServices.WebEntities
{
    /// <summary>
    /// Base classs for filtering web entities
    /// </summary>
    public class WebEntityFilterBase
    {
    }
}
