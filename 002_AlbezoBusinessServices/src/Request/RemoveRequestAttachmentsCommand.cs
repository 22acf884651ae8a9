/*
 * Deletes RequestAttachment rows by attachment id and reports how many rows were removed. Execute
 * turns the id array into a comma-separated list of quoted ids, stores it in a field and runs
 * DataPortal_Execute directly. That method parses the list back into Guids and issues one
 * parameterized DELETE. Both private fields are carried through OnGetState and OnSetState, so the
 * command keeps its state when serialized.
 */
using System;
using System.Collections.Generic;
using Albezo.CommonServices.BO;
using System.Linq;
using Csla;
using System.Data;
using System.Text;
using Albezo.CommonServices.Extensions;
using Albezo.CommonServices;
using Albezo.CommonServices.Shared.CommandObjects;
using Csla.Core;
using FluentValidation;
using FluentValidation.Results;
using Csla.Rules;
using System.Web.UI.WebControls;
using Csla.Serialization.Mobile;

namespace Albezo.BusinessServices.Request
{
    [Serializable]
    internal class RemoveRequestAttachmentsCommand : CPCommandBase<RemoveRequestAttachmentsCommand>
    {
        private string attachmentList =string.Empty;
        private int recordsAffected;
        public int RecordsAffected
        {
            get { return recordsAffected; }
        }
        /// <summary>
        /// A null or empty array returns a command that never ran, with RecordsAffected left at 0.
        /// </summary>
        public static RemoveRequestAttachmentsCommand Execute(Guid[] list)
        {            
            var command =new RemoveRequestAttachmentsCommand ();

            if (list == null || list.Length == 0)
            {
              return command;
            }

            StringBuilder sb = new StringBuilder(512);
            foreach (Guid id in list)
            {
                sb.AppendFormat("'{0}',", id.ToString());
            }
            // Drops the trailing comma left by the loop.
            if (sb.Length > 0) { sb.Length--; }
            command.attachmentList= sb.ToString();            
            command.DataPortal_Execute();
            return command;
        }
        protected override void OnGetState(SerializationInfo info, StateMode mode)
        {
            base.OnGetState(info, mode);
            info.AddValue("attachmentList", attachmentList);
            info.AddValue("recordsAffected", recordsAffected);
        }
        protected override void OnSetState(SerializationInfo info, StateMode mode)
        {
            recordsAffected = info.GetValue<int>("recordsAffected");
            attachmentList = info.GetValue<string>("attachmentList");
            base.OnSetState(info, mode);
        }
        protected override void DataPortal_Execute()
        {
            var db = CPUtilities.CreateDatabase();
            var attachmentIds = new List<Guid>();
            // A null list is treated as empty. Each piece has its spaces and the quotes added by
            // Execute stripped, and any piece that does not parse as a Guid is skipped, so nothing
            // runs if none parse.
            foreach (string item in (attachmentList ?? string.Empty).Split(','))
            {
                Guid attachmentId;
                if (Guid.TryParse(item.Trim().Trim('\''), out attachmentId))
                {
                    attachmentIds.Add(attachmentId);
                }
            }
            if (attachmentIds.Count == 0)
            {
                return;
            }
            // Each id gets its own parameter, so for two ids the statement becomes DELETE FROM
            // RequestAttachment WHERE AttachmentId IN (@AttachmentId0,@AttachmentId1), and index i
            // binds attachmentIds[i].
            var parameterNames = attachmentIds.Select((id, index) => "@AttachmentId" + index);
            var deleteStatment = string.Format("DELETE FROM RequestAttachment WHERE AttachmentId IN ({0})", string.Join(",", parameterNames));
            using (var cmd = db.GetSqlStringCommand(deleteStatment))
            {
               for (int i = 0; i < attachmentIds.Count; i++)
               {
                   db.AddInParameter(cmd, "@AttachmentId" + i, DbType.Guid, attachmentIds[i]);
               }
               // RecordsAffected reports the row count returned by the delete.
               recordsAffected = db.ExecuteNonQuery(cmd);
               
            }

        }

    }
}
