/*
 * Runs the configurable fields pipeline against two in-memory fakes instead of a database.
 * FakeFieldsRepository supplies the field structure table and the stored values, and
 * FakeMetadataRepository supplies the fields the resource may use. Fields.Get and Fields.Set take
 * batches of UDFDataAccessInitializer and key their results by entity id. UDFDataAccess is also
 * driven directly through Get and Validate, with deltas built by ConvertFieldChangesToXml. The
 * tests check which fields reach the output XML, how values are read and written in the de-DE
 * client culture, and which violation types come back. Each test builds its own fakes and
 * accesses, so no state carries from one test to the next.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Albezo.BusinessServices.ConfigurableFields;
using Albezo.BusinessServices.ConfigurableFields.DataController;
using Albezo.CommonServices;
using Albezo.CommonServices.Rules;
using Albezo.WebApi.Models.ConfigurableFields;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// The configurable fields job up to the database: field metadata and stored values come from
    /// in-memory repositories in place of SQL Server; Fields preloads the structure, UDFDataAccess
    /// applies the client's XML delta, converts and validates the values.
    /// </summary>
    public class ConfigurableFieldsTests
    {
        /// <summary>
        /// Fixed ids keep the fakes and the assertions in step: TaskId keys the dictionaries that
        /// Get, Set and GetValues return, and FakeMetadataRepository.Get asserts ResourceId.
        /// </summary>
        private static readonly Guid TaskId = new Guid("6f1c1c55-0d5e-4b38-9a57-4f1e0d0f0001");
        private static readonly Guid ResourceId = new Guid("6f1c1c55-0d5e-4b38-9a57-4f1e0d0f0002");
        /// <summary>
        /// Code keys: Red and Blue are stored on Code1 and Red on Code2 by GetValues, while Gold
        /// appears only in the deltas the tests send.
        /// </summary>
        private static readonly Guid Red = new Guid("6f1c1c55-0d5e-4b38-9a57-4f1e0d0f00a1");
        private static readonly Guid Blue = new Guid("6f1c1c55-0d5e-4b38-9a57-4f1e0d0f00a2");
        private static readonly Guid Gold = new Guid("6f1c1c55-0d5e-4b38-9a57-4f1e0d0f00a3");

        [Fact]
        public void FieldsGetPreloadsStoredValuesAndSetReportsBrokenRules()
        {
            // Both Get and Set go through this one Fields instance and the same initializer; IsNew
            // stays false, so the fake returns the stored values.
            var fields = new Fields(new FakeFieldsRepository(), new FakeMetadataRepository());
            var initializer = new UDFDataAccessInitializer
            {
                Entity = UDFEntity.Task,
                EntityId = TaskId,
                ResourceId = ResourceId,
                CultureClient = new CultureInfo("de-DE")
            };

            // Get returns entity id to XML text. ToDictionary on the Id attribute would throw on a
            // repeated Id, so the lookup also shows that each field appears once.
            var xml = XElement.Parse(fields.Get(new[] { initializer })[TaskId]);
            var byId = xml.Descendants("field").ToDictionary(x => (string)x.Attribute("Id"));

            // The field the resource may not see is dropped; the multi-choice code keeps both codes.
            Assert.Equal(new[] { "Code1", "Code2", "Date1", "Number1", "Text1" }, byId.Keys.OrderBy(x => x));
            Assert.Equal("Hello", byId["Text1"].Value);
            // The stored 1234.5000m is written in de-DE with a comma decimal separator and without
            // the trailing zeros of the stored scale.
            Assert.Equal("1234,5", byId["Number1"].Value);
            // Code1 is multi-choice (Multiple in the structure, MultiSelect in the metadata), so
            // each stored code becomes a value element, keyed by its GUID and holding its caption,
            // in the order GetValues added them.
            Assert.Equal(new[] { Red.ToString(), Blue.ToString() }, byId["Code1"].Elements("value").Select(x => (string)x.Attribute("key")));
            Assert.Equal("Blue", byId["Code1"].Elements("value").Last().Value);
            // Code2 is locked after entry and holds a value on an existing task.
            Assert.True(((ConfigurableFieldsMetadata)(short)byId["Code2"].Attribute("metadata")).HasFlag(ConfigurableFieldsMetadata.ReadOnly));
            Assert.False(((ConfigurableFieldsMetadata)(short)byId["Code1"].Attribute("metadata")).HasFlag(ConfigurableFieldsMetadata.ReadOnly));

            // Each change breaks exactly one rule. The empty Text1 breaks Mandatory. 250 lies
            // outside the 1 to 100 range the structure rows give number fields, though inside the
            // metadata's 1 to 10000. The date text does not parse. Code2 is locked with a stored
            // value.
            initializer.ClientSideDelta = UDFDataAccess.ConvertFieldChangesToXml(new[]
            {
                new FieldChangeModel { FieldId = "Text1", Value = "" },
                new FieldChangeModel { FieldId = "Number1", Value = "250" },
                new FieldChangeModel { FieldId = "Date1", Value = "not a date" },
                new FieldChangeModel { FieldId = "Code2", Key = Blue.ToString() }
            }).ToString();
            // Set runs with SaveOnValidMetadataCheck off; only the rules it returns are checked.
            initializer.SaveOnValidMetadataCheck = false;

            // Set returns, per entity id, the broken rules with their Code, Property and Severity.
            var rules = fields.Set(new[] { initializer })[TaskId].ToList();

            // The rules are sorted before comparing because their order is not asserted; four
            // changes give exactly four rules.
            Assert.Equal(
                new[] { "BoundsCheck:Number1", "Invalidformat:Date1", "Mandatory:Text1", "Noteditable:Code2" },
                rules.Select(x => x.Code + ":" + x.Property).OrderBy(x => x));
            Assert.All(rules, x => Assert.Equal(RuleSeverity.Error, x.Severity));
        }

        [Fact]
        public void DeltaValuesConvertInTheClientCultureThenTheDatabaseCulture()
        {
            // NewAccess gives an existing task, so the stored values from FakeFieldsRepository are
            // the base the delta is applied to.
            var access = NewAccess();
            access.CultureClient = new CultureInfo("de-DE");

            // The delta may stand inside a udf element, as the temp-db repositories build it.
            var delta = new XElement(
                "udf",
                new XElement("property", new XAttribute("id", "isNew"), new XAttribute("value", "0")),
                UDFDataAccess.ConvertFieldChangesToXml(new IFieldChange[]
                {
                    new FieldChange { FieldId = "Number1", Value = "12,5" },
                    new FieldChange { FieldId = "TaskText3", Value = "12/31/2024" },
                    new FieldChange { FieldId = "Code1", Key = Gold.ToString(), Value = "Gold" },
                    new FieldChange { FieldId = "Code2", Value = Red.ToString() },
                    new FieldChange { FieldId = "Code2", Key = Gold.ToString() },
                    new FieldChange { FieldId = "Unknown9", Value = "ignored" }
                })).ToString();

            // The delta names Date1 by its Item, TaskText3. It replaces Code1's codes, sends Code2
            // twice, and includes Unknown9, which no metadata row names.
            var byId = XElement.Parse(access.Get(delta)).Descendants("field").ToDictionary(x => (string)x.Attribute("Id"));

            // "12,5" reads as twelve and a half in de-DE and is written back unchanged.
            Assert.Equal("12,5", byId["Number1"].Value);
            // "12/31/2024" has no month 31 in de-DE's day-first order, yet it comes out as 31
            // December written in de-DE form. The change reached Date1 even though it named
            // TaskText3.
            Assert.Equal("31.12.2024", byId["Date1"].Value);
            // Code1 held Red and Blue; after a change that sends only Gold it holds only Gold, so
            // a code change replaces the stored list even on a multi-choice field.
            Assert.Equal(new[] { "Gold" }, byId["Code1"].Elements("value").Select(x => x.Value));
            // A field that takes one code keeps the last one sent.
            Assert.Equal(new[] { Gold.ToString() }, byId["Code2"].Elements("value").Select(x => (string)x.Attribute("key")));
            // The impacted fields are listed by Field name, comma-separated, in delta order.
            // TaskText3 appears as Date1, Code2 appears once for its two changes, and Unknown9
            // does not appear.
            Assert.Equal("Number1,Date1,Code1,Code2", access.ClientSideImpacts);
            // The stored state is returned when the client state is reinitialized.
            Assert.Equal("1234,5", XElement.Parse(access.Get(delta, true)).Descendants("field").Single(x => (string)x.Attribute("Id") == "Number1").Value);

            // "12 Stück" is not a number in any culture, and the key "red" is not a GUID.
            var bad = UDFDataAccess.ConvertFieldChangesToXml(new[]
            {
                new FieldChange { FieldId = "Number1", Value = "12 Stück" },
                new FieldChange { FieldId = "Code1", Key = "red" }
            }).ToString();
            var violations = XElement.Parse(access.Validate(bad)).Elements("violation").ToList();
            // Violations come in delta order. The fieldformat attribute carries the numeric value
            // of each field's FieldFormat.
            Assert.Equal(new[] { "Number1:3", "Code1:1" }, violations.Select(x => (string)x.Attribute("id") + ":" + (string)x.Attribute("fieldformat")));
            Assert.All(violations, x => Assert.Equal("Invalidformat", (string)x.Attribute("type")));
        }

        [Fact]
        public void ValidationRulesAndTheirExceptions()
        {
            // Builds the delta from the given changes and returns Validate's XML text. The empty
            // string means nothing was violated.
            string Validate(UDFDataAccess access, params FieldChange[] changes) =>
                access.Validate(UDFDataAccess.ConvertFieldChangesToXml(changes).ToString());

            // Locked after entry: a new entity may change the field, an existing one may not.
            var existing = NewAccess();
            Assert.Contains("Noteditable", Validate(existing, new FieldChange { FieldId = "Code2", Key = Gold.ToString() }));
            var created = NewAccess();
            created.IsNew = true;
            Assert.DoesNotContain("Noteditable", Validate(created, new FieldChange { FieldId = "Code2", Key = Gold.ToString() }));

            // Text length against Minimum and Maximum; a number within its bounds passes.
            var access = NewAccess();
            // Text1's length must lie between 2 and 10: "H" has 1 character and "Hello world!" has
            // 12. "Hi", at exactly 2, passes below, together with a number well inside its bounds.
            Assert.Contains("BoundsCheck", Validate(access, new FieldChange { FieldId = "Text1", Value = "H" }));
            Assert.Contains("BoundsCheck", Validate(access, new FieldChange { FieldId = "Text1", Value = "Hello world!" }));
            Assert.Equal(string.Empty, Validate(access, new FieldChange { FieldId = "Text1", Value = "Hi" }, new FieldChange { FieldId = "Number1", Value = "100" }));

            // An emptied hidden mandatory field is not reported; the visible one is, unless errors are ignored.
            var hidden = NewAccess(hideText: true);
            Assert.Equal(string.Empty, Validate(hidden, new FieldChange { FieldId = "Text1", Value = "" }));
            Assert.Contains("Mandatory", Validate(access, new FieldChange { FieldId = "Text1", Value = "" }));
            // The flag stays set on this access, so any later Validate on it would ignore metadata
            // errors too.
            access.IgnoreMetadataErrors = true;
            Assert.Equal(string.Empty, Validate(access, new FieldChange { FieldId = "Text1", Value = "" }));
        }

        [Fact]
        public void ViolationsBecomeBrokenRulesAndBadRequestsAreRefused()
        {
            // A null violations element gives an empty sequence, not an exception.
            Assert.Empty(UDFDataAccess.ConvertMetadataViolationsToBrokenRules(null));
            var rules = UDFDataAccess.ConvertMetadataViolationsToBrokenRules(XElement.Parse(
                "<violations><violation id='Text1' type='Duplicate' severity='Warning' caption='Reference'/>" +
                "<violation id='Code1' type='Mandatory' severity='Error'/></violations>")).ToList();
            // The severity attribute maps by name onto RuleSeverity.
            Assert.Equal(RuleSeverity.Warning, rules[0].Severity);
            Assert.Equal(RuleSeverity.Error, rules[1].Severity);
            // The description starts with the caption when the violation carries one, and with the
            // field id when it does not.
            Assert.StartsWith("Reference", rules[0].Description);
            Assert.StartsWith("Code1", rules[1].Description);

            // Builds a minimal request: the action as an additional param, plus EntityName and
            // EntityId as properties.
            XElement Request(string entity, string action) => new XElement(
                "udf",
                new XElement("additional", new XElement("param", new XAttribute("id", "action"), new XAttribute("value", action))),
                new XElement("property", new XAttribute("id", "EntityName"), new XAttribute("value", entity)),
                new XElement("property", new XAttribute("id", "EntityId"), new XAttribute("value", TaskId.ToString())));

            // An entity name outside UDFEntity and an unknown action are each refused with
            // ArgumentException when the request is processed.
            Assert.Throws<ArgumentException>(() => new UDFDataTransport(Request("Spaceship", "validate")).ProcessXml());
            Assert.Throws<ArgumentException>(() => new UDFDataTransport(Request("Task", "publish")).ProcessXml());
            // Malformed delta text surfaces as XmlException from Validate instead of turning into
            // a violation.
            Assert.Throws<System.Xml.XmlException>(() => NewAccess().Validate("<delta><data>"));
        }

        /// <summary>
        /// An existing Task for the test resource in the de-DE client culture; hideText is passed
        /// through to the metadata fake.
        /// </summary>
        private static UDFDataAccess NewAccess(bool hideText = false)
        {
            return new UDFDataAccess(new FakeFieldsRepository(), new FakeMetadataRepository(hideText))
            {
                Entity = UDFEntity.Task,
                EntityId = TaskId,
                ResourceId = ResourceId,
                CultureClient = new CultureInfo("de-DE")
            };
        }

        /// <summary>
        /// The Task fields the resource may use: Secret1 is in the structure but not here.
        /// </summary>
        private class FakeMetadataRepository : IUDFMetadataRepository
        {
            private readonly bool _hideText;

            public FakeMetadataRepository(bool hideText = false)
            {
                _hideText = hideText;
            }

            /// <summary>
            /// The asserts run inside the fake, so a call made for another entity or resource fails
            /// the test where it happens.
            /// </summary>
            public UDFMetadataDTO Get(UDFMetadataArgs args)
            {
                Assert.Equal(UDFEntity.Task, args.Entity);
                Assert.Equal(ResourceId, args.ResourceId);
                return new UDFMetadataDTO
                {
                    Fields = new List<UDFMetadata>
                    {
                        new UDFMetadata { Field = "Text1", Item = "TaskText1", FieldFormat = FieldFormat.Text, Caption = "Reference", Mandatory = true, Hidden = _hideText, Minimum = 2, Maximum = 10 },
                        new UDFMetadata { Field = "Number1", Item = "TaskText2", FieldFormat = FieldFormat.Number, Minimum = 1, Maximum = 10000 },
                        new UDFMetadata { Field = "Date1", Item = "TaskText3", FieldFormat = FieldFormat.Date },
                        new UDFMetadata { Field = "Code1", Item = "TaskCode1", FieldFormat = FieldFormat.Code, MultiSelect = true },
                        new UDFMetadata { Field = "Code2", Item = "TaskCode2", FieldFormat = FieldFormat.Code, LockedAfterEntry = true }
                    }
                };
            }
        }

        /// <summary>
        /// The stored values of the task and the Task field structure in the column layout the
        /// structure query returns.
        /// </summary>
        private class FakeFieldsRepository : IFieldsRespository
        {
            /// <summary>
            /// Every column the structure query returns, with its type. Rows leave DBNull in each
            /// column that Add does not set, apart from the bool columns.
            /// </summary>
            private static readonly (string Name, Type Type)[] Columns =
            {
                ("SectionName", typeof(string)), ("SectionId", typeof(Guid)), ("ContentTabSectionId", typeof(string)), ("SectionOrder", typeof(int)),
                ("GroupName", typeof(string)), ("GroupId", typeof(Guid)), ("GroupHeader", typeof(string)), ("GroupHeaderShow", typeof(bool)),
                ("GroupHeaderLines", typeof(int)), ("DisplayableColumns", typeof(int)), ("Field", typeof(string)), ("SysMandatory", typeof(bool)),
                ("SysReadOnly", typeof(bool)), ("Mandatory", typeof(bool)), ("ReadOnly", typeof(bool)), ("Hidden", typeof(bool)),
                ("LockedAfterEntry", typeof(bool)), ("Minimum", typeof(decimal)), ("Maximum", typeof(decimal)), ("DuplicateCheck", typeof(byte)),
                ("Item", typeof(string)), ("FieldFormat", typeof(byte)), ("Caption", typeof(string)), ("Multiple", typeof(bool)),
                ("EntityBased", typeof(bool)), ("AssociatedEntity", typeof(string)), ("LinkUrl", typeof(string)), ("DisplayableRows", typeof(int)),
                ("Trigger", typeof(bool)), ("Target", typeof(bool)), ("DisplayColumn", typeof(int)), ("Calculation", typeof(int)),
                ("SurveyList", typeof(bool)), ("HasValues", typeof(bool)), ("UDFCode", typeof(Guid)), ("UDFDescription", typeof(string)),
                ("UDFText", typeof(string)), ("UDFNumber", typeof(decimal)), ("UDFDate", typeof(DateTime)), ("SectionItemOrder", typeof(int)),
                ("Formula", typeof(string)), ("CalculateFrequency", typeof(int)), ("DefaultValues", typeof(string)), ("TitleDefinitionType", typeof(string)),
                ("SystemMaximum", typeof(decimal)), ("TableName", typeof(string)), ("HistoryTracking", typeof(bool)), ("ConditionalValueImpact", typeof(bool)),
                ("ConditionalPropertyImpact", typeof(bool)), ("ClientImpact", typeof(bool)), ("HideGroup", typeof(bool)), ("Entity", typeof(string)),
                ("DisplayMode", typeof(byte)), ("IsValidValue", typeof(bool)), ("ColumnName", typeof(string)), ("SharedCodeDetail", typeof(Guid))
            };

            /// <summary>
            /// The billing office id is not used. The table is named after the entity and holds one
            /// row per field.
            /// </summary>
            public DataTable GetFieldStructure(UDFEntity entity, Guid billingOfficeId)
            {
                var table = new DataTable(entity.ToString());
                foreach (var column in Columns)
                {
                    table.Columns.Add(column.Name, column.Type);
                }

                void Add(string field, string item, FieldFormat format, bool multiple = false, bool mandatory = false, bool locked = false)
                {
                    var row = table.NewRow();
                    // Every bool column starts false, so no flag column is read as DBNull.
                    foreach (var column in Columns.Where(x => x.Type == typeof(bool)))
                    {
                        row[column.Name] = false;
                    }

                    row["Field"] = field;
                    row["Item"] = item;
                    row["FieldFormat"] = (byte)format;
                    row["Caption"] = field;
                    row["Multiple"] = multiple;
                    row["Mandatory"] = mandatory;
                    row["LockedAfterEntry"] = locked;
                    // Only text and number fields get bounds: text length 2 to 10, numbers 1 to
                    // 100.
                    if (format == FieldFormat.Text || format == FieldFormat.Number)
                    {
                        row["Minimum"] = format == FieldFormat.Text ? 2m : 1m;
                        row["Maximum"] = format == FieldFormat.Text ? 10m : 100m;
                    }

                    table.Rows.Add(row);
                }

                // Secret1 is in the structure and has a stored value but is missing from the
                // metadata, which is how it gets dropped from Get's output.
                Add("Text1", "TaskText1", FieldFormat.Text, mandatory: true);
                Add("Secret1", "TaskText9", FieldFormat.Text);
                Add("Number1", "TaskText2", FieldFormat.Number);
                Add("Date1", "TaskText3", FieldFormat.Date);
                Add("Code1", "TaskCode1", FieldFormat.Code, multiple: true);
                Add("Code2", "TaskCode2", FieldFormat.Code, locked: true);
                // AcceptChanges leaves every row Unchanged, as if it had been read from the
                // database.
                table.AcceptChanges();
                return table;
            }

            /// <summary>
            /// Values are keyed by Item (TaskText1 and so on), not by Field name; Get maps them
            /// onto fields through the Item column.
            /// </summary>
            public Dictionary<Guid, FieldValueCollection> GetValues(IReadOnlyCollection<UDFDataAccessInitializer> initializers)
            {
                var values = new FieldValueCollection
                {
                    { "TaskText1", new FieldValue { TextValue = "Hello" } },
                    { "TaskText9", new FieldValue { TextValue = "Top secret" } },
                    { "TaskText2", new FieldValue { NumericValue = 1234.5000m } }
                };
                // Red is added before Blue; that order is what the Code1 assertions expect.
                var colours = new FieldValue();
                colours.CodeValues.Add(new KeyValuePair<Guid, string>(Red, "Red"));
                colours.CodeValues.Add(new KeyValuePair<Guid, string>(Blue, "Blue"));
                values.Add("TaskCode1", colours);
                var locked = new FieldValue();
                locked.CodeValues.Add(new KeyValuePair<Guid, string>(Red, "Red"));
                values.Add("TaskCode2", locked);
                // New entities get an empty collection. Existing ones share the same collection
                // instance. Repeated entity ids would make ToDictionary throw.
                return initializers.ToDictionary(x => x.EntityId, x => x.IsNew ? new FieldValueCollection() : values);
            }
        }
    }
}
