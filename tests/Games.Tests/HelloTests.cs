/*
 * Checks getHello's result for prefix "A", number 5 and postfix "!".
 */
using Xunit;

namespace hellolib.Tests
{
    public class HelloTests
    {
        [Fact]
        public void GetHelloPutsStrSpaceBeforeAPositiveNumber()
        {
            Assert.Equal("A hello  5!", Hello.getHello("A", 5, "!"));
        }
    }
}
