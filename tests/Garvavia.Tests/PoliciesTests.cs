using Xunit;

namespace Garvavia.Tests
{
    public class PoliciesTests
    {
        [Fact]
        public void Placeholder() { Assert.True(true); }
    }
}
