/*
 * Declares one builder returning an attachments query string for an entity, given the inner join
 * text to include.
 */
using Albezo.BusinessServices.Opportunity;
using Albezo.BusinessServices.Repositories.EntityFilter;

namespace Albezo.BusinessServices.Repositories.KnowledgeManagement
{
    public interface IKnowledgeItemsQueryProvider
    {
        string GetRetrievalAttachmentsQuery(string entity, string attachmentsAccessibleInnerJoin);
    }
}
