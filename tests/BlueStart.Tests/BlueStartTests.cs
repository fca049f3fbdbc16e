using Rendalor.SELNOVAN.MT8855x.TestSet;
using Xunit;

namespace BlueStart.Tests {
    public class BlueStartTests {
        [Fact]
        public void ConnectToTestSetFindsAndConnectsTheTestSet() {
            MT8855.StatusCode status = BlueStart.ConnectToTestSet();
            try {
                Assert.Equal(MT8855.StatusCode.Success, status);
            }
            finally {
                // The instrument is the program's own static field; it is closed as Main closes it.
                var field = typeof(BlueStart).GetField("instrument", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
                var instrument = (MT8855)field.GetValue(null);
                Assert.NotNull(instrument);
                Assert.True(instrument.TestSetConnected);
                Assert.Equal(MT8855.TestSetState.Idle, instrument.CurrentTestSetState);
                instrument.Close();
            }
        }
    }
}
