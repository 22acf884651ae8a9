/*
 * Describes one web API route by its HTTP method, its relative path and its route template, all
 * kept as plain strings.
 */
namespace Albezo.WebApi.Models.SystemSettings
{
    public class RouteModel
    {
        public string HttpMethod { get; set; }
        public string RelativePath { get; set; }
        public string Template { get; set; }
    }
}
