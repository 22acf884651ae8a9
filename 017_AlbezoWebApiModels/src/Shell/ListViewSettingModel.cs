/*
 * Ordered key-value settings for a list view; starts empty and allows repeated keys.
 */
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Shell
{
    public class ListViewSettingModel : BaseModel
    {
		public IList<KeyValuePair<string, string>> Settings { get; set; } = new List<KeyValuePair<string, string>>();
    }
}
