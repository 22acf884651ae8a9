/*
 * Returns a command result through one output property per value type: boolean, nullable date,
 * decimal, Guid, integer and string.
 */
using System;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeSheetCommandModel : BaseModel
    {
        public bool OutputBoolean { get; set; }
        public DateTime? OutputDateTime { get; set; }
        public decimal OutputDecimal { get; set; }
        public Guid OutputGuid { get; set; }
        public int OutputInt { get; set; }
        public string OutputString { get; set; }
    }
}
