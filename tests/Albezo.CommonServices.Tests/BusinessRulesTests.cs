/*
 * Defines a CSLA business object, Assignment, with a required name, a name length limit and a date
 * order rule, and tests how its broken rules appear and clear as properties change. Objects are
 * made through the data portal, whose create step checks all rules at once. Each test constructor
 * calls TestContext.Set, since xUnit makes a new test class instance for every test.
 */
using System;
using System.Linq;
using Albezo.CommonServices.BO;
using Albezo.CommonServices.BO.Rules;
using Csla;
using Xunit;

namespace Albezo.CommonServices.Tests
{
    [Serializable]
    public class Assignment : CPBusinessBase<Assignment>
    {
        /// <summary>
        /// Registered properties are what the rules and GetProperty/SetProperty refer to, and each
        /// setter re-runs the rules for its property.
        /// </summary>
        public static readonly PropertyInfo<string> NameProperty = RegisterProperty<string>(c => c.Name);
        public static readonly PropertyInfo<SmartDate> StartProperty = RegisterProperty<SmartDate>(c => c.Start);
        public static readonly PropertyInfo<SmartDate> FinishProperty = RegisterProperty<SmartDate>(c => c.Finish);

        public string Name
        {
            get { return GetProperty(NameProperty); }
            set { SetProperty(NameProperty, value); }
        }

        public SmartDate Start
        {
            get { return GetProperty(StartProperty); }
            set { SetProperty(StartProperty, value); }
        }

        public SmartDate Finish
        {
            get { return GetProperty(FinishProperty); }
            set { SetProperty(FinishProperty, value); }
        }

        public static Assignment NewAssignment()
        {
            // Going through the data portal runs DataPortal_Create, so a new object starts with
            // its rules already checked.
            return DataPortal.Create<Assignment>();
        }

        protected override void AddBusinessRules()
        {
            base.AddBusinessRules();
            BusinessRules.AddRule(new StringRequiredRule(NameProperty, "Name"));
            // 10 is the maximum length and 4101 the API error code: "Design" at 6 characters
            // passes, and "Design review" at 13 breaks the rule.
            BusinessRules.AddRule(new StringMaxLengthRule(NameProperty, "Name", 10, 4101));
            // Finish must be greater than or equal to Start: one day earlier breaks it and the
            // same day mends it.
            BusinessRules.AddRule(new DateCompareRule(FinishProperty, StartProperty, "Start", FinishProperty, "Finish", DateCompareRule.Comparison.GE));
        }

        protected override void DataPortal_Create()
        {
            // Checking here makes a new object with an empty Name report the required rule as
            // broken before any property is set.
            BusinessRules.CheckRules();
        }
    }

    public class BusinessRulesTests
    {
        public BusinessRulesTests()
        {
            TestContext.Set();
        }

        [Fact]
        public void RequiredMaxLengthAndDateRangeRulesBreakAndMend()
        {
            var assignment = Assignment.NewAssignment();
            Assert.False(assignment.IsValid);
            // The message comes from page content 60055 with the field caption.
            Assert.Equal("X-60055", assignment.BrokenRulesCollection.Single().Description);

            assignment.Name = "Design";
            Assert.True(assignment.IsValid);

            assignment.Name = "Design review";
            Assert.False(assignment.IsValid);
            // The API error code travels in the rule's name.
            Assert.Contains("ApiErrorCode=4101", assignment.BrokenRulesCollection.Single().RuleName);

            assignment.Name = "Review";
            assignment.Start = new SmartDate(new DateTime(2024, 3, 5));
            assignment.Finish = new SmartDate(new DateTime(2024, 3, 4));
            Assert.False(assignment.IsValid);
            // Only the date rule is broken here, and its text comes from page content 61005.
            Assert.Equal("X-61005", assignment.BrokenRulesCollection.Single().Description);
            assignment.Finish = new SmartDate(new DateTime(2024, 3, 5));
            Assert.True(assignment.IsValid);
        }

        [Fact]
        public void GetAllBrokenRulesGathersTheObjectsRules()
        {
            var assignment = Assignment.NewAssignment();
            // Eleven characters break only the length rule, so both collections hold exactly that
            // one rule.
            assignment.Name = new string('x', 11);
            Assert.Equal(assignment.BrokenRulesCollection.Select(r => r.RuleName), assignment.GetAllBrokenRules().Select(r => r.RuleName));
        }

        [Fact]
        public void EachObjectHasItsOwnRuleCheckProperties()
        {
            // Adding an entry to one object's dictionary leaves a newly created object's
            // dictionary empty.
            Assignment.NewAssignment().BusinessRulesCheckProperties.Add("Name", "Name");
            Assert.Empty(Assignment.NewAssignment().BusinessRulesCheckProperties);
        }

        [Fact]
        public void SuppressedRulesReportNothingUntilCheckedAgain()
        {
            var assignment = Assignment.NewAssignment();
            // Suppression makes the object report valid despite its empty Name, and turning it off
            // brings the broken rule back.
            assignment.SuppressRuleCheck = true;
            Assert.True(assignment.IsValid);
            assignment.SuppressRuleCheck = false;
            Assert.False(assignment.IsValid);
        }
    }
}
