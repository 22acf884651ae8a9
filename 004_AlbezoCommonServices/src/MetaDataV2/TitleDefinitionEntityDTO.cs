namespace Albezo.CommonServices.MetaDataV2
{
    /// <summary>
    /// Data holder for one title field definition: its caption, its field name and whether it is
    /// mandatory or calculated.
    /// </summary>
    public class TitleDefinitionEntityDTO
    {
        /// <summary>
        /// MDF Caption associated with the field
        /// </summary>
        public string Caption
        {
            get;
            set;
        }

        /// <summary>
        /// Indicates if the field is mandatory
        /// </summary>
        public bool Mandatory
        {
            get;
            set;
        }
        /// <summary>
        /// MDF Field name associated with a specific MDF caption
        /// </summary>
        public string Field
        {
            get;
            set;
        }

        /// <summary>
        /// Indicates if the field is calculated
        /// </summary>
        public bool IsCalculated
        {
            get;
            set;
        }

        public bool Unused
        {
            get;
            set;
        }

    }      
}
