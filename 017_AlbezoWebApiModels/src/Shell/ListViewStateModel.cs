/*
 * Saved list view state: the primary filter defaults to "recent", the Recent enum name in
 * lowercase, and secondary filters map names to lists of key-value pairs.
 */
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.Shell
{
    public class ListViewStateModel : BaseModel
    {
        public string PrimaryFilter { get; set; } = DataListActionFilterTypeEnum.Recent.ToString().ToLower();
        public IDictionary<string, List<KeyValuePair<string, string>>> SecondaryFilters { get; set; } = new Dictionary<string, List<KeyValuePair<string, string>>>();
    }
}
