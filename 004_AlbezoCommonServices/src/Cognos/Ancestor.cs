namespace Albezo.CommonServices.Cognos
{
    /// <summary>
    /// A folder or package above a content-store object: its store id, search path, title and
    /// object class.
    /// </summary>
    public class Ancestor
    {
        public Ancestor(string id, string searchPath, string title, string objectClass)
        {
            Id = id;
            SearchPath = searchPath;
            Title = title;
            ObjectClass = objectClass;
        }

        public string Id { get; }

        public string ObjectClass { get; }

        public string SearchPath { get; }

        public string Title { get; }
    }
}
