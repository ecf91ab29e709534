using System;
using System.Threading;
using Garvavia.Policies;
using Xunit;

namespace Garvavia.Tests
{
    public class PoliciesTests
    {
        [Fact]
        public void DoOnlyCount_RunsAtMostMaxCountTimes_UntilReset()
        {
            var policy = new DoOnlyCount(2);
            int runs = 0;
            for (int i = 0; i < 4; i++) policy.Apply(() => runs++);
            Assert.Equal(2, runs);
            Assert.True(policy.PastCount);
            policy.Reset(1);
            policy.Apply(() => runs++);
            policy.Apply(() => runs++);
            Assert.Equal(3, runs);
            policy.Reset(0);
            policy.Apply(() => runs++);
            Assert.Equal(3, runs);
        }

        [Fact]
        public void DoOnlyCount_ResetFromInsideTheDelegate_DoesNotCountThatRun()
        {
            var policy = new DoOnlyCount();
            int runs = 0;
            policy.Apply(() => { runs++; policy.Reset(1); });
            Assert.False(policy.PastCount);
            policy.Apply(() => runs++);
            policy.Apply(() => runs++);
            Assert.Equal(2, runs);
        }

        [Fact]
        public void OnceEvery_RunsOncePerPeriod_AndResetAllowsTheNextRunAtOnce()
        {
            var policy = new OnceEvery(TimeSpan.FromSeconds(1));
            int runs = 0;
            policy.Apply(() => runs++);
            Assert.True(policy.isSet);
            policy.Apply(() => runs++);
            Assert.Equal(1, runs);
            Thread.Sleep(1200);
            policy.Apply(() => runs++);
            Assert.Equal(2, runs);
            policy.Apply(() => runs++);
            Assert.Equal(2, runs);
            policy.Reset();
            Assert.False(policy.isSet);
            policy.Apply(() => runs++);
            Assert.Equal(3, runs);
        }
    }
}
