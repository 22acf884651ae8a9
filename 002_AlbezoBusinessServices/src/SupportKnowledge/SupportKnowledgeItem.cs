/*
 * A plain read-only data carrier for a knowledge entry. Its fields are internal, so only code in
 * the same assembly fills them, and each public property simply returns its field. It has no base
 * class, rules or data access of its own.
 */
using Csla.Rules;
using Albezo.CommonServices.BO.Rules;
using System;


namespace Albezo.BusinessServices.SupportKnowledge
{
    /// <summary>
    /// Unlike the CSLA types beside it, this class is not marked [Serializable] and has no
    /// constructor that sets values. Instances keep default field values until assembly code
    /// assigns them.
    /// </summary>
    public class SupportKnowledgeItem
    {
        internal Guid _kbid;
        public Guid KBID
        {
            get { return _kbid; }
        }

        internal string _description;
        public string Description
        {
            get { return _description; }
        }

        internal string _title;
        public string Title
        {
            get { return _title; }
        }

        internal string _problemdescription;
        public string ProblemDescription
        {
            get { return _problemdescription; }
        }

        internal Guid _requestId;
        public Guid RequestId
        {
            get { return _requestId; }
        }

        internal Csla.SmartDate _createdOn;
        public Csla.SmartDate CreatedON
        {
            get { return _createdOn; }
        }

        internal Guid _createdBy;
        public Guid CreatedBy
        {
            get { return _createdBy; }
        }

        internal string _name;
        public string Name
        {
            get { return _name; }
        }

        internal string _cptype;
        public string CPType
        {
            get { return _cptype; }
        }

        internal bool _accessible;
        public bool Accesssible
        {
            get { return _accessible; }
        }
    }
}
