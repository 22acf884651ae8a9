/*
 * Holds the ids, dates and settings that a demand display starts from.
 */
namespace Albezo.WebApi.Models.ResourceScheduling
{
    using System;
    using System.Threading;

    public class DemandDefaultsModel
    {
        public decimal	ConversionToDay	{	get;	set;	}

        public Guid	CriteriaId	{	get;	set;	}

        public DateTime	OffsetDate	{	get;	set;	}

        public Guid	ResourceId	{	get;	set;	}

        public bool	ShowAssignedResource	{	get;	set;	}

        public Guid	ViewId	{	get;	set;	}

        /// <summary>
        /// Read-only and captured at construction from the current thread's culture; casting
        /// DayOfWeek to short gives Sunday 0 and Monday 1.
        /// </summary>
        public short FirstDayOfWeek { get; } = (short)Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek;

        public char PlanInDaysSetting { get;	set;	}	=	'H';
    }
}
