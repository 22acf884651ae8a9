/*
 * Describes one column a scheduling view can offer: its source entity, alias, caption and data
 * type, plus multi-value and uniqueness flags.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;

    public class ColumnDefinitionModel
    {
        public string	Entity	{	get;	set;	}

        public string	AliasName	{	get;	set;	}

        public string	Caption	{	get;	set;	}

        public string	DataType	{	get;	set;	}

        public bool	IsMultiValues	{	get;	set;	}

        public bool	IsUnique	{	get;	set;	}

        public string	TargetAliasNames	{	get;	set;	}

        /// <summary>
        /// Not nullable, so an unset value is Guid.Empty.
        /// </summary>
        public Guid BillingOfficeId { get; set; }
    }
}
