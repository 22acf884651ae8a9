using System;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.Locking;
using Csla;

namespace Albezo.BusinessServices.Opportunity
{
	public partial class OpportunityEntity
	{
		public static readonly PropertyInfo<RecordLockEntity> RecordLockProperty = RegisterProperty<RecordLockEntity>(p => p.RecordLock);
		/// <summary>
		/// Represents the Record Lock
		/// </summary>
		public RecordLockEntity RecordLock
		{
			get { return GetProperty(RecordLockProperty); }
		}

		/// <summary>
		/// Aquires the lock.
		/// </summary>
		public void AquireLock()
		{
			// Requires Name and OpportunityId to be loaded. The lock is stored on the object, and
			// the static overload below discards the result.
			LoadProperty(RecordLockProperty, RecordLockEntity.LockRecord("OPP", OpportunityId, Name));
		}

		/// <summary>
		/// Lock an opportunity from the UI
		/// </summary>
		/// <param name="opportunityId"></param>
		/// <param name="opportunityName"></param>
		public static void AquireLock(Guid opportunityId, string opportunityName)
		{
			RecordLockEntity.LockRecord("OPP", opportunityId, opportunityName);
		}

		/// <summary>
		/// Read the lock but do not aquire it.
		/// </summary>
		public void ReadLock()
		{
			LoadProperty(RecordLockProperty, RecordLockEntity.GetRecordLock("OPP", OpportunityId));
		}

		/// <summary>
		/// Releases the lock.
		/// </summary>
		public void ReleaseLock()
		{
			// After unlocking, the lock is re-read so that RecordLock reflects the current state.
			RecordLockEntity.UnLockRecord("OPP", OpportunityId, "", false);
			ReadLock();
		}

		/// <summary>
		/// releases the lock
		/// </summary>
		/// <param name="opportunityId"></param>
		public static void ReleaseLock(Guid opportunityId)
		{
			RecordLockEntity.UnLockRecord("OPP", opportunityId, "", false);
		}


	}
}
