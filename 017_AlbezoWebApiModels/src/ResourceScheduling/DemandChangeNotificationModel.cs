/*
 * Reports a change to one demand entity: the kind of change, the demand type, whether it is a
 * dependency, and the id of the user who made it.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using CommonServices.Framework;
    using BusinessServices.ResourceScheduling;

    public class DemandChangeNotificationModel
    {
        public ChangeType	ChangeType	{	get;	set;	}

        public DemandType	DemandType	{	get;	set;	}

        public Guid	EntityId	{	get;	set;	}

        public bool	IsDependency	{	get;	set;	}

        public Guid	UpdatedBy	{	get;	set;	}
    }
}
