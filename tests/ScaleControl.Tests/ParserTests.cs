/*
 * Feeds hand-built frames through a FeedPort attached as each scale's port, then checks the
 * weight, motion, units, model and state that each frame leaves behind. Each Assert follows its
 * Feed directly, so the parsed values must be set by the time Feed returns. A frame that fails to
 * convert shows up as a weight of -1, while a frame that is ignored leaves the previous weight in
 * place. MagicScale works out the model from each frame in turn, so one instance reads several
 * formats in a row.
 */
using SolleNia.Communications.Scales;
using Xunit;

namespace ScaleControl.Tests
{
    /// <summary>Frames of each indicator through the real parsers, fed from a port.</summary>
    public class ParserTests
    {
        private static FeedPort Attach(BaseScale scale)
        {
            var port = new FeedPort();
            // Setting Port is what connects the parser to the fed text.
            scale.Port = port;
            return port;
        }

        [Fact]
        public void GenericScale_KeepsSignAndDigits_StripsParityBit_MarksBadText()
        {
            var scale = new GenericScale();
            var port = Attach(scale);
            // STX, leading spaces, a minus sign, units and CR LF: only the signed number is kept.
            port.Feed("\u0002   -120 kg\r\n");
            Assert.Equal(-120, scale.Weight);
            // '1','2','3','4' with the parity bit set still read as digits.
            port.Feed("\u0002" + new string("1234".Select(c => (char)(c | 0x80)).ToArray()) + "\r");
            Assert.Equal(1234, scale.Weight);
            // A frame with no digits leaves the last weight, 1234, unchanged.
            port.Feed("\u0002 kg\r");
            Assert.Equal(1234, scale.Weight);
            port.Feed("\u00021-2\r");
            Assert.Equal(-3, scale.Weight);
        }

        [Fact]
        public void BilanciaiScale_AddsNetAndTare_IgnoresShortLines_MarksBadNumbers()
        {
            var scale = new BilanciaiScale();
            var port = Attach(scale);
            // Net 900 plus tare 100 gives the asserted 1000.
            port.Feed("$       900       100    B  \r\n");
            Assert.Equal(1000, scale.Weight);
            // A line with only the net field is ignored, so the weight stays 1000.
            port.Feed("$       500\r\n");
            Assert.Equal(1000, scale.Weight);
            // A net field that does not convert marks the reading bad with -1.
            port.Feed("$       9x0       100    B  \r\n");
            Assert.Equal(-1, scale.Weight);
        }

        [Fact]
        public void ToledoScale_ReadsSignMotionUnits_MarksBadNumbers()
        {
            var scale = new ToledoScale();
            var port = Attach(scale);
            // Status byte 0x3A is 0x20 with flag bits 0x02, 0x08 and 0x10; together they must give
            // a negative, moving kg reading. The first six digits, 001234, are the weight.
            port.Feed("\u00021" + (char)(0x20 | 0x02 | 0x08 | 0x10) + " 001234000000\r");
            Assert.Equal(-1234, scale.Weight);
            Assert.True(scale.Motion);
            Assert.Equal("kg", scale.Units);
            // Plain 0x20 status (a space) has none of those bits, so the reading is positive,
            // steady and lb.
            port.Feed("\u00021  000500000000\r");
            Assert.Equal(500, scale.Weight);
            Assert.False(scale.Motion);
            Assert.Equal("lb", scale.Units);
            port.Feed("\u00021  00a500000000\r");
            Assert.Equal(-1, scale.Weight);
        }

        [Fact]
        public void MagicScale_Btek_SignMotionAndUnderload()
        {
            var scale = new MagicScale();
            var port = Attach(scale);
            // Leading minus, KG and the trailing M are asserted to give -1234, in motion, in kg.
            port.Feed("\u0002-   1234KGM\r\n");
            Assert.Equal(-1234, scale.Weight);
            Assert.True(scale.Motion);
            Assert.Equal("kg", scale.Units);
            Assert.Equal(MagicScale.ScaleModel.Btek, scale.Model);
            Assert.Equal(ScaleState.Valid, scale.State);
            // The underload marker forces the weight to 0 even though the digits say 1234; the
            // overload frame after it does the same.
            port.Feed("\u0002    1234LGU\r\n");
            Assert.True(scale.UnderLoad);
            Assert.Equal(0, scale.Weight);
            Assert.Equal(ScaleState.Under, scale.State);
            port.Feed("\u0002    1234LGO\r\n");
            Assert.True(scale.OverLoad);
            Assert.Equal(0, scale.Weight);
            Assert.Equal(ScaleState.Over, scale.State);
        }

        [Fact]
        public void MagicScale_BilanciaiAndToledo_ReadStatusFlags()
        {
            var scale = new MagicScale();
            var port = Attach(scale);
            // Status 'D' (0x44): 0x04 over range, 0x02 clear so in motion.
            port.Feed("$       900       100    D  \r\n");
            Assert.Equal(1000, scale.Weight);
            Assert.Equal(MagicScale.ScaleModel.Bilanciai, scale.Model);
            Assert.Equal(ScaleState.Invalid, scale.State);
            Assert.True(scale.Motion);
            // IsLegalScale depends on the last model read: true for this model here, false for the
            // model read at the first frame of the next test.
            Assert.True(scale.IsLegalScale());
            // Status 0x24 is 0x20 plus bit 0x04, which the test expects to give OutOfRange with no
            // motion; the plain 0x20 frame after it gives Valid.
            port.Feed("\u00021" + (char)(0x20 | 0x04) + " 002000000000\r\n");
            Assert.Equal(2000, scale.Weight);
            Assert.Equal(MagicScale.ScaleModel.Toledo, scale.Model);
            Assert.Equal(ScaleState.OutOfRange, scale.State);
            Assert.False(scale.Motion);
            port.Feed("\u00021  002000000000\r\n");
            Assert.Equal(ScaleState.Valid, scale.State);
            // A Bilanciai frame whose net does not convert is marked bad, not read by the fallback.
            port.Feed("$       9x0       100    B  \r\n");
            Assert.Equal(-1, scale.Weight);
        }

        [Fact]
        public void MagicScale_ZM305AndGSE_AndZeroRefusedForGSE()
        {
            var scale = new MagicScale();
            var port = Attach(scale);
            port.Feed("     1500 kg G\r\n");
            Assert.Equal(1500, scale.Weight);
            Assert.Equal("kg", scale.Units);
            Assert.Equal(MagicScale.ScaleModel.ZM305, scale.Model);
            Assert.False(scale.IsLegalScale());
            port.Feed("1200 lb Gross\r\n");
            Assert.Equal(1200, scale.Weight);
            Assert.Equal(MagicScale.ScaleModel.GSE, scale.Model);
            // Tare lines are consumed without changing the weight.
            port.Feed("300 lb Tare\r\n");
            Assert.Equal(1200, scale.Weight);
            // Zeroing is refused with an exception while the last model read is this one.
            Assert.Throws<Exception>(() => scale.ZeroScale());
        }

        [Fact]
        public void MagicScale_Fallback_TakesDigitsAndPoint_MarksTextInvalid_StartsMotionOnJump()
        {
            var scale = new MagicScale();
            var port = Attach(scale);
            // The fallback keeps digits and the decimal point, giving 1234.5; the jump from the
            // earlier weight is what sets Motion.
            port.Feed("G  1234.5 lb\r\n");
            Assert.Equal(1234.5, scale.Weight);
            Assert.Equal(ScaleState.Valid, scale.State);
            Assert.True(scale.Motion);
            // Text without digits gives -1 and Invalid.
            port.Feed("no weight\r\n");
            Assert.Equal(-1, scale.Weight);
            Assert.Equal(ScaleState.Invalid, scale.State);
        }
    }
}
