/*
 * Produces the SQL that lists knowledge-management attachments linked to records of one table,
 * limited to those the logged-in user may see. The query is a composite-format template:
 * GetRetrievalAttachmentsQuery puts the table name into {0} and a join fragment into {1}. The
 * caller must bind @LoggedInUserId. Four SELECT branches over KMAttachment are combined with UNION
 * ALL inside a CTE, so rows are not deduplicated across branches. The outer SELECT returns them
 * ordered by Title. Every table is read WITH (NOLOCK), so results may include uncommitted changes.
 */
namespace Albezo.BusinessServices.Repositories.KnowledgeManagement
{
    /// <summary>
    /// The template's first branch returns shared, undeleted attachments the user can reach in any
    /// of three ways. The first is a KMAvailableTo or KMAllowEditTo entry for the user or the
    /// user's current workgroup. The second is holding feature VKM or MKM, directly or through a
    /// role, when the attachment has no RES or WG entry. The third is having created it. The second
    /// branch adds the user's own unshared attachments. Both branches drop an attachment whose
    /// subcategory sits in an active queue, unless one of the user's roles is assigned to that
    /// queue.
    /// </summary>
    public class KnowledgeItemsQueryProvider : IKnowledgeItemsQueryProvider
    {
        private const string RetrievalAttachmentsQuery = @"
WITH CTE_Attachments(EntityId,AttachmentId,FileDescription,FileName,Title,CreatedById,CreatedOn,CreatedByName,CreatedByAlternateName,UpdatedById,UpdatedByName,UpdatedByAlternateName,UpdatedOn,[Description])
     AS (SELECT a1.ReferenceId AS EntityId,
                a1.attachmentid,
                a1.filedescription,
                a1.filename,
                a1.title,
                a1.createdby AS CreatedById,
                a1.createdon,
                r.name AS CreatedByName,
                r.AlternateName AS CreatedByAlternateName,
                a1.UpdatedBy AS UpdatedById,
                resUpd.[Name] AS UpdatedByName,
                resUpd.AlternateName AS UpdatedByAlternateName,
                a1.UpdatedOn,
                a1.[Description] AS [Description]
         FROM   kmattachment a1 WITH (NOLOCK)
                {1} = a1.ReferenceId
                INNER JOIN resources r WITH (NOLOCK)
                  ON r.resourceid = a1.createdby
                LEFT JOIN Resources resUpd WITH (NOLOCK)
                  ON resUpd.ResourceId = a1.UpdatedBy
         WHERE  (a1.subcategory NOT IN (SELECT DISTINCT kme.subcategoryid
                                        FROM   kmqueue kmq WITH (NOLOCK)
                                               INNER JOIN kmqueuerole kmr WITH (NOLOCK)
                                                 ON kmr.QueueId = kmq.QueueId
                                               INNER JOIN kmqueueentry kme WITH (NOLOCK)
                                                 ON kme.queueid = kmq.queueid
                                        WHERE  kmq.deleted = 0x0)
                  OR a1.subcategory IN (SELECT DISTINCT kme.subcategoryid
                                        FROM   kmqueue kmq WITH (NOLOCK)
                                               INNER JOIN kmqueuerole kmr WITH (NOLOCK)
                                                 ON kmr.QueueId = kmq.QueueId
                                               INNER JOIN kmqueueentry kme WITH (NOLOCK)
                                                 ON kme.queueid = kmq.queueid
                                        WHERE  kmq.deleted = 0x0
                                               AND kmr.roleid IN (SELECT rr.roleid
                                                                  FROM   resourcerole rr WITH (NOLOCK)
                                                                  WHERE  rr.ResourceId = @LoggedInUserId)))
                AND A1.ReferenceTable = '{0}'
                AND a1.deleted = 0x0
                AND A1.Shared = 0x1
                AND (EXISTS (SELECT KMAvailableToType
                             FROM   KMAvailableTo WITH (NOLOCK)
                             WHERE  AvailableTo = @LoggedInUserId
                                    AND AttachmentId = A1.AttachmentId
                                    AND KMAvailableToType = 'RES'
                             UNION 
                             SELECT KMAvailableToType
                             FROM   KMAvailableTo WITH (NOLOCK)
                             WHERE  AvailableTo = (SELECT workgroupid
                                                   FROM   WorkgroupMember WITH (NOLOCK)
                                                   WHERE  resourceid = @LoggedInUserId
                                                          AND historical = 0x0)
                                    AND AttachmentId = A1.AttachmentId
                                    AND KMAvailableToType = 'WG'
                             UNION 
                             SELECT KMAllowEditToType
                             FROM   KMAllowEditTo WITH (NOLOCK)
                             WHERE  AllowEditTo = @LoggedInUserId
                                    AND AttachmentId = A1.AttachmentId
                             UNION 
                             SELECT KMAllowEditToType
                             FROM   KMAllowEditTo WITH (NOLOCK)
                             WHERE  AllowEditTo = (SELECT workgroupid
                                                   FROM   WorkgroupMember WITH (NOLOCK)
                                                   WHERE  resourceid = @LoggedInUserId
                                                          AND historical = 0x0)
                                    AND AttachmentId = A1.AttachmentId)
                      OR (EXISTS (SELECT ResourceId
                                  FROM   ResourceFeature WITH (NOLOCK)
                                  WHERE  (FeatureCode IN ('VKM','MKM'))
                                         AND ResourceId = @LoggedInUserId
                                  UNION 
                                  SELECT DISTINCT rr.ResourceId
                                  FROM   rolefeature r WITH (NOLOCK)
                                         INNER JOIN resourcerole rr WITH (NOLOCK)
                                           ON r.roleid = rr.roleid
                                  WHERE  (r.FeatureCode IN ('VKM','MKM'))
                                         AND rr.resourceid = @LoggedInUserId)
                          AND NOT EXISTS (SELECT KMAvailableToType
                                          FROM   KMAvailableTo WITH (NOLOCK)
                                          WHERE  AttachmentId = A1.AttachmentId
                                                 AND KMAvailableToType IN ('RES','WG')))
                      OR A1.createdby = @LoggedInUserId)
         UNION ALL
         SELECT a2.ReferenceId AS EntityId,
                a2.AttachmentId,
                a2.FileDescription,
                a2.FileName,
                a2.Title,
                a2.CreatedBy AS CreatedById,
                a2.CreatedOn,
                r2.Name AS CreatedByName,
                r2.AlternateName AS CreatedByAlternateName,
                a2.UpdatedBy AS UpdatedById,
                resUpd.Name AS UpdatedByName,
                resUpd.AlternateName AS UpdatedByAlternateName,
                a2.UpdatedOn,
                a2.[Description] AS [Description]
         FROM   KMAttachment A2 WITH (NOLOCK)
                {1} = a2.ReferenceId
                INNER JOIN Resources r2 WITH (NOLOCK)
                  ON r2.ResourceID = a2.createdBy
                LEFT JOIN Resources resUpd WITH (NOLOCK)
                  ON resUpd.ResourceId = a2.UpdatedBy
         WHERE  (a2.subcategory NOT IN (SELECT DISTINCT kme.subcategoryid
                                        FROM   kmqueue kmq WITH (NOLOCK)
                                               INNER JOIN kmqueuerole kmr WITH (NOLOCK)
                                                 ON kmr.QueueId = kmq.QueueId
                                               INNER JOIN kmqueueentry kme WITH (NOLOCK)
                                                 ON kme.queueid = kmq.queueid
                                        WHERE  kmq.deleted = 0x0)
                  OR a2.subcategory IN (SELECT DISTINCT kme.subcategoryid
                                        FROM   kmqueue kmq WITH (NOLOCK)
                                               INNER JOIN kmqueuerole kmr WITH (NOLOCK)
                                                 ON kmr.QueueId = kmq.QueueId
                                               INNER JOIN kmqueueentry kme WITH (NOLOCK)
                                                 ON kme.queueid = kmq.queueid
                                        WHERE  kmq.deleted = 0x0
                                               AND kmr.roleid IN (SELECT rr.roleid
                                                                  FROM   resourcerole rr WITH (NOLOCK)
                                                                  WHERE  rr.ResourceId = @LoggedInUserId)))
                AND a2.ReferenceTable = '{0}'
                AND a2.Shared = 0x0
                AND a2.deleted = 0x0
                AND a2.createdBy = @LoggedInUserId
         UNION ALL
         SELECT a3.ReferenceId AS EntityId,
                a3.AttachmentId,
                a3.FileDescription,
                a3.FileName,
                a3.Title,
                a3.CreatedBy AS CreatedById,
                a3.CreatedOn,
                r.[Name] AS CreatedByName,
                r.AlternateName AS CreatedByAlternateName,
                a3.UpdatedBy AS UpdatedById,
                resUpd.Name AS UpdatedByName,
                resUpd.AlternateName AS UpdatedByAlternateName,
                a3.UpdatedOn,
                a3.[Description] AS [Description]
         FROM   KMAttachment a3 WITH (NOLOCK)
                {1} = a3.ReferenceId
                INNER JOIN Resources r WITH (NOLOCK)
                  ON r.ResourceID = a3.CreatedBy
                LEFT JOIN Resources resUpd WITH (NOLOCK)
                  ON resUpd.ResourceId = a3.UpdatedBy
         WHERE  (a3.subcategory NOT IN (SELECT DISTINCT kme.subcategoryid
                                        FROM   kmqueue kmq WITH (NOLOCK)
                                               INNER JOIN kmqueuerole kmr WITH (NOLOCK)
                                                 ON kmr.QueueId = kmq.QueueId
                                               INNER JOIN kmqueueentry kme WITH (NOLOCK)
                                                 ON kme.queueid = kmq.queueid
                                        WHERE  kmq.deleted = 0x0))
                AND a3.ReferenceTable = '{0}'
                AND a3.Shared = 0x1
                AND a3.deleted = 0x0
                AND a3.AvailToGuest = 0x1
                AND R.deleted = 0x0
                AND EXISTS (SELECT contactid
                            FROM   contact WITH (NOLOCK)
                            WHERE  contactid = @LoggedInUserId)
                AND NOT EXISTS (SELECT KMAvailableToType
                                FROM   KMAvailableTo WITH (NOLOCK)
                                WHERE  AttachmentId = a3.AttachmentId
                                       AND KMAvailableToType IN ('RES','WG'))
         UNION ALL
         SELECT a4.ReferenceId AS EntityId,
                a4.AttachmentId,
                a4.FileDescription,
                a4.FileName,
                a4.Title,
                a4.CreatedBy AS CreatedById,
                a4.CreatedOn,
                c.Name AS CreatedByName,
                '' AS CreatedByAlternateName,
                a4.UpdatedBy AS UpdatedById,
                resUpd.Name AS UpdatedByName,
                resUpd.AlternateName AS UpdatedByAlternateName,
                a4.UpdatedOn,
                a4.[Description] AS [Description]
         FROM   KMAttachment a4 WITH (NOLOCK)
                {1} = a4.ReferenceId
                INNER JOIN Contact c WITH (NOLOCK)
                  ON c.Contactid = a4.CreatedBy
                LEFT JOIN Resources resUpd WITH (NOLOCK)
                  ON resUpd.ResourceId = a4.UpdatedBy
         WHERE  (a4.subcategory NOT IN (SELECT DISTINCT kme.subcategoryid
                                        FROM   kmqueue kmq WITH (NOLOCK)
                                               INNER JOIN kmqueuerole kmr WITH (NOLOCK)
                                                 ON kmr.QueueId = kmq.QueueId
                                               INNER JOIN kmqueueentry kme WITH (NOLOCK)
                                                 ON kme.queueid = kmq.queueid
                                        WHERE  kmq.deleted = 0x0))
                AND a4.ReferenceTable = '{0}'
                AND a4.Shared = 0x1
                AND a4.deleted = 0x0
                AND a4.AvailToGuest = 0x1
                AND c.deleted = 0x0
                AND NOT EXISTS (SELECT KMAvailableToType
                                FROM   KMAvailableTo WITH (NOLOCK)
                                WHERE  AttachmentId = a4.AttachmentId
                                       AND KMAvailableToType IN ('RES','WG')))
SELECT   *
FROM     CTE_Attachments
ORDER BY Title;
";

        /// <summary>
        /// entity is inserted verbatim between the single quotes that ReferenceTable is compared
        /// with, so it must be the stored table name and contain no quote character.
        /// attachmentsAccessibleInnerJoin replaces the text directly before "= aN.ReferenceId" in
        /// every branch. It must therefore be a join ending in ON and a column, so that the
        /// template completes the condition as "ON column = a1.ReferenceId". Whatever it joins
        /// narrows the rows further, because the join is inner or otherwise filtering as the caller
        /// writes it.
        /// </summary>
        public string GetRetrievalAttachmentsQuery(string entity, string attachmentsAccessibleInnerJoin)
        {
            // string.Format fills all four branches in one pass, putting the same table name and
            // the same join into each. Any literal brace added to the template later must be
            // doubled, or Format throws FormatException.
            return string.Format(RetrievalAttachmentsQuery, entity, attachmentsAccessibleInnerJoin);
        }
    }
}
