/*
 * Lists the available choices for three time code slots. The constructor creates each list empty,
 * and the private setters mean callers fill these lists rather than replace them.
 */
using System;
using System.Collections.Generic;

namespace Albezo.WebApi.Models.TimeSheet
{
    public class TimeCodesModel : BaseModel
    {
        public TimeCodesModel()
        {
            TimeCode1 = new List<IdentityModel<Guid>>();
            TimeCode2 = new List<IdentityModel<Guid>>();
            TimeCode3 = new List<IdentityModel<Guid>>(); 
        }
        public IList<IdentityModel<Guid>> TimeCode1 { get; private set; }
        public IList<IdentityModel<Guid>> TimeCode2 { get; private set; }
        public IList<IdentityModel<Guid>> TimeCode3 { get; private set; }
    }
}
