using System;
using Albezo.BusinessServices.Shared;
using Albezo.CommonServices.CPCache;
using Xunit;

namespace Albezo.BusinessServices.Tests
{
    /// <summary>
    /// Planning units: hours, days and FTE converted both ways, and the unit a resource plans in read from the cache
    /// (the resource's own, else the system's, else hours), as the time and project entities ask for it.
    /// </summary>
    public class PlanningInDaysTests
    {
        [Fact]
        public void HoursDaysAndFteConvertBothWays()
        {
            // 2.5 days of 7.5 hours, 0.5 FTE over 20 working days of 8 hours.
            Assert.Equal(18.75m, PlanningInDays.ConvertToHours(2.5m, PlanningInDays.Day, 7.5m, 0));
            Assert.Equal(80m, PlanningInDays.ConvertToHours(0.5m, PlanningInDays.Fraction, 8m, 20));
            Assert.Equal(3.125m, PlanningInDays.ConvertToHours(3.1254m, PlanningInDays.Hour, 8m, 20));
            Assert.Equal(0m, PlanningInDays.ConvertToHours(5m, "X", 8m, 20));

            PlanningInDays.ConvertHoursToDaysFTE(80m, 8m, 20);
            Assert.Equal(10m, PlanningInDays.dDays);
            Assert.Equal(0.5m, PlanningInDays.dFTE);

            // No conversion factor: no days and no FTE rather than a division by zero.
            PlanningInDays.ConvertHoursToDaysFTE(80m, 0m, 20);
            Assert.Equal(0m, PlanningInDays.dDays);
            Assert.Equal(0m, PlanningInDays.dFTE);
        }

        [Fact]
        public void EachThreadReadsTheDaysAndFteItConverted()
        {
            // A project saved on another request's thread in between does not change what this one reads back.
            PlanningInDays.ConvertHoursToDaysFTE(80m, 8m, 20);
            var other = new System.Threading.Thread(() => PlanningInDays.ConvertHoursToDaysFTE(16m, 8m, 10));
            other.Start();
            other.Join();
            Assert.Equal(10m, PlanningInDays.dDays);
            Assert.Equal(0.5m, PlanningInDays.dFTE);
        }

        [Fact]
        public void UnitTypeIsTheResourcesOwnElseTheSystemsAndTheFallbackIsKept()
        {
            var own = Guid.NewGuid();
            var other = Guid.NewGuid();
            MemCache<string>.CachePut($"UnitType_{Guid.Empty}_TIM", PlanningInDays.Fraction, CacheRegion.CPData);
            MemCache<string>.CachePut($"UnitType_{own}_TIM", PlanningInDays.Day, CacheRegion.CPData);

            Assert.Equal(PlanningInDays.Day, PlanningInDays.UserUnitType(own, "tim"));
            Assert.Equal(PlanningInDays.Fraction, PlanningInDays.UserUnitType(other, "TIM"));
            // The system's unit is now kept under the resource's own key.
            Assert.Equal(PlanningInDays.Fraction, MemCache<string>.CacheGet($"UnitType_{other}_TIM", CacheRegion.CPData));
            // An external client plans in hours whatever the settings.
            Assert.Equal(PlanningInDays.Hour, PlanningInDays.UserUnitType(own, "TIM", true));
            Assert.Throws<ArgumentOutOfRangeException>(() => PlanningInDays.UserUnitType(own, "TIME"));
        }
    }
}
