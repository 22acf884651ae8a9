/*
 * Pins down behaviour of the web API models and the enums they share with services. The tests
 * cover how path and field-name setters camel-case their input, and that a skill catalogue
 * survives a NetDataContractSerializer round trip with its identities intact. They also cover how
 * a workgroup node reads from client JSON, which fields DataListModel.Shape asks for, and which
 * numbers and database codes the enums map to. Each test builds its own objects and shares no
 * state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;
using Albezo.WebApi.Models;
using Albezo.WebApi.Models.AdminSkill;
using Albezo.WebApi.Models.Shell;
using Albezo.WebApi.Models.Workgroup;
using Albezo.BusinessServices.ResourceScheduling;
using Albezo.BusinessServices.Task;
using Albezo.CommonServices;
using Albezo.CommonServices.Locking;
using Albezo.CommonServices.Rules;
using Xunit;

namespace Albezo.WebApi.Models.Tests
{
    public class ModelTests
    {
        [Fact]
        public void PathsAndFieldNamesAreSentInCamelCase()
        {
            var action = new ActionConfigModel();
            var cell = new ListCardCellConfigModel();

            // The setter lowercases as it stores. "Order.ItemId" becomes "order.itemId", and an
            // all-capital segment like "ID" becomes "id", while the empty segment between the two
            // dots is kept.
            action.PathOverride = "Order.ItemId";
            Assert.Equal("order.itemId", action.PathOverride);
            action.PathOverride = "FOOBar..ID";
            Assert.Equal("fooBar..id", action.PathOverride);
            // Null is stored as null, not turned into an empty string.
            action.PathOverride = null;
            Assert.Null(action.PathOverride);

            // "FOO bar" and "revisions[0].Name" show the same rule on field names: a leading
            // capital run is lowered, and the indexer part is left alone.
            cell.FieldName = "FOO bar";
            Assert.Equal("foo bar", cell.FieldName);
            cell.FieldName = "revisions[0].Name";
            Assert.Equal("revisions[0].name", cell.FieldName);
        }

        [Fact]
        public void CachedSkillCatalogueKeepsItsIdentities()
        {
            // The skill repository caches this model; the cache serializes with
            // NetDataContractSerializer by default.
            var createdBy = Guid.NewGuid();
            // One skill with one competency is enough to reach both identity types. UpdatedBy uses
            // the nullable-Guid variant with a null Id.
            var skills = new AdminSkillsModel(new[]
            {
                new AdminSkillModel
                {
                    Competencies = new List<AdminSkillCompetencyModel>
                    {
                        new AdminSkillCompetencyModel
                        {
                            Name = "Advanced",
                            CreatedBy = new IdentityModel<Guid> { Id = createdBy, Name = "Ann", Abbreviation = "RES", Accessible = true },
                            UpdatedBy = new IdentityModel<Guid?> { Id = null, Name = "nobody" }
                        }
                    }
                }
            });

            var serializer = new NetDataContractSerializer();
            var stream = new MemoryStream();
            serializer.WriteObject(stream, skills);
            // The stream is rewound after writing; otherwise ReadObject would start reading at its
            // end.
            stream.Position = 0;
            var copy = (AdminSkillsModel)serializer.ReadObject(stream);

            var competency = copy.Skills.Single().Competencies.Single();
            Assert.Equal(createdBy, competency.CreatedBy.Id);
            Assert.Equal("Ann", competency.CreatedBy.Name);
            Assert.Equal("RES", competency.CreatedBy.Abbreviation);
            Assert.True(competency.CreatedBy.Accessible);
            // A null Id and a name-only identity must survive the round trip as well.
            Assert.Null(competency.UpdatedBy.Id);
            Assert.Equal("nobody", competency.UpdatedBy.Name);
        }

        [Fact]
        public void WorkgroupNodeFromTheClientKeepsItsIdentity()
        {
            // The open-task restriction save reads each node's Workgroup.Id.
            var id = Guid.NewGuid();
            // Keys are in PascalCase, as the data member names must match for
            // DataContractJsonSerializer to fill them.
            var json = "{\"Workgroup\":{\"Id\":\"" + id + "\",\"Name\":\"Sales\"}}";

            var serializer = new DataContractJsonSerializer(typeof(WorkgroupModel));
            var node = (WorkgroupModel)serializer.ReadObject(new MemoryStream(Encoding.UTF8.GetBytes(json)));

            Assert.Equal(id, node.Workgroup.Id);
            Assert.Equal("Sales", node.Workgroup.Name);
        }

        [Fact]
        public void DataListAsksForTheFieldOfEveryColumnThatShowsOne()
        {
            // An action column without a value leads, as in the list configurations.
            var list = new DataListModel
            {
                EntityField = "project",
                AdditionalFields = new[] { "contractAmount" },
                Headers = new[]
                {
                    new DataListHeaderModel(),
                    new DataListHeaderModel { Value = "ProjectName" },
                    new DataListHeaderModel { Value = "Status" }
                }
            };

            // The header without a Value is skipped. The others are camel-cased in order
            // ("ProjectName" to "projectName"), then EntityField, then AdditionalFields, joined by
            // commas.
            Assert.Equal("projectName,status,project,contractAmount", list.Shape);
        }

        [Fact]
        public void NumbersAndCodesFromTheDatabaseMeanWhatTheCallersTest()
        {
            // EntityLock's status query: 0 none, 1 mine, 2 another user's, 3 mine elsewhere.
            Assert.Equal(LockStatus.Unlocked, (LockStatus)0);
            Assert.Equal(LockStatus.Acquired, (LockStatus)1);
            // LockedBySelf and LockOwnedByCurrentUser must share one value.
            Assert.Equal(LockStatus.LockOwnedByCurrentUser, LockStatus.LockedBySelf);
            Assert.Equal(LockStatus.Locked, (LockStatus)2);
            Assert.Equal(LockStatus.LockOwnedByCurrentUserFromDifferentMachine, (LockStatus)3);

            // [~ResourceDemandItems].EntityType codes reach the updater and refresh factories.
            Assert.Equal(DemandType.TaskAssignment, Enum.Parse(typeof(DemandType), "PRJ"));
            Assert.Equal(DemandType.ProjectedResource, Enum.Parse(typeof(DemandType), "ENG"));
            Assert.Equal(DemandType.Schedule, Enum.Parse(typeof(DemandType), "CAL"));
            Assert.Equal(DemandType.ResourceRequest, Enum.Parse(typeof(DemandType), "REQ"));
            Assert.Equal(DemandType.ProjectTeam, (DemandType)4);

            // PPW settings map 'D' to 1 and 'F' to 2; validators return FailureType 0 or 1.
            Assert.Equal(PNDUnit.Days, (PNDUnit)1);
            Assert.Equal(PNDUnit.FTEs, (PNDUnit)2);
            Assert.Equal(RuleSeverity.Warning, (RuleSeverity)1);
            Assert.Equal(Priority.High, (Priority)3);
        }
    }
}
