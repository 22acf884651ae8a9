/*
 * Describes a configurable action: its type, arguments, icon, link, nested children and optional
 * path and accessibility overrides, plus label data. Under data-contract serialization only
 * DataMember properties are written, so LabelConfig and TooltipConfig stay out while Label and
 * Tooltip go in.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Albezo.WebApi.Models.Shell
{
    [DataContract]
    public class ActionConfigModel : ILabel
    {
        private string _pathOverride;

        [DataMember]
        public string AccessibleOverride { get; set; }

        [DataMember]
        public ActionType ActionType { get; set; }

        [DataMember]
        public Dictionary<string, string> Args { get; set; }

        /// <summary>
        /// Children are the same type, so actions can nest; ListViewCardConfigModel gathers only
        /// the first level of these for labels.
        /// </summary>
        [DataMember]
        public ActionConfigModel[] Children { get; set; }

        [DataMember]
        public string Icon { get; set; }

        [DataMember]
        public string Id { get; set; }

        [DataMember]
        public MenuItemModel Link { get; set; }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string PathOverride
        {
            // The value is stored raw and passed through ToCamelCase on every read, so what a
            // caller sets may differ from what it reads back.
            get { return _pathOverride.ToCamelCase(); }
            set { _pathOverride = value; }
        }

        [DataMember]
        public string PrefixPathOverride {get; set;}

        [DataMember]
        public string Resolver { get; set; }

        [DataMember]
        public bool UseAccessibleOverride { get; set; }

        [DataMember]
        public bool UsePathOverride { get; set; }

        #region ILabel

        [DataMember]
        public string Label { get; set; }

        public LabelModel LabelConfig { get; set; }

        [DataMember]
        public string Tooltip { get; set; }

        public LabelModel TooltipConfig { get; set; }

        #endregion ILabel
    }
}
