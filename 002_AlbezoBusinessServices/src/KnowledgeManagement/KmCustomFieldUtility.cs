using System;
using System.Collections.Generic;
using Albezo.CommonServices.Extensions;

namespace Albezo.BusinessServices.KnowledgeManagement
{
    /// <summary>
    /// A class to retreive custom metadata
    /// </summary>
    public class KmCustomFieldUtility : IKmCustomFieldUtility
    {
        /// <summary>
        /// The repository is the only data source; this class validates arguments and delegates
        /// every read to it.
        /// </summary>
        private readonly IKmCustomFieldRepository _kmCustomFieldRepository;

        /// <summary>
        /// Class Constructor
        /// </summary>
        /// <param name="kmCustomFieldRepository"></param>
        public KmCustomFieldUtility(IKmCustomFieldRepository kmCustomFieldRepository)
        {
            _kmCustomFieldRepository = kmCustomFieldRepository ?? throw new ArgumentNullException("kmCustomFieldRepository");
        }

        ///<summary>
        ///Retrieve metadata list
        ///</summary>
        public IEnumerable<KmCustomFieldMetadata> GetMedatata(Albezo.CommonServices.Framework.IExecutionContext context)
        {
            // A null context throws here, before any repository call is made.
            context.ArgumentIsNotNull(nameof(context));

            return _kmCustomFieldRepository.GetMetadata(context);
        }

        /// <summary>
        /// Retrieve all the custom metadata values for a single metadata entry
        /// </summary>
        /// <param name="context">IExecutionContext</param>
        /// <param name="id"></param>
        /// <returns></returns>
        public IEnumerable<KmCustomFieldOption> GetOptions(Albezo.CommonServices.Framework.IExecutionContext context, string id)
        {
            context.ArgumentIsNotNull(nameof(context));
            // Only null is rejected; an empty id is passed through to the repository unchanged.
            id.ArgumentIsNotNull(nameof(id));

            return _kmCustomFieldRepository.GetOptions(context, id);
        }
    }
}
