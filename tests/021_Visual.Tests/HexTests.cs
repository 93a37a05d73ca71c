/*
 * Checks Memory's Intel HEX handling. It parses records into dataSegments and reports errors,
 * joins records that touch, merges segments with AddBinary, flattens them with ToBinary and writes
 * them back with DumpIntelHex. Re-parsing that output must give the same image. The merge test
 * also reads the optiboot bootloader from the system's Arduino tree, so that file must be
 * installed.
 */
using System.IO;
using System.Linq;
using Visual.Micro.GoHex;
using Xunit;

namespace Visual.Micro.Tests
{
    /// <summary>Intel HEX read, merge and write (the sketch + bootloader merge rests on these).</summary>
    public class HexTests
    {
        /// <summary>
        /// An absolute path: the merge test fails on a machine where the arduino package has not
        /// put the bootloader there.
        /// </summary>
        const string Optiboot = "/usr/share/arduino/hardware/arduino/avr/bootloaders/optiboot/optiboot_atmega328.hex";

        [Fact]
        public void ExtendedAddressRecordMovesTheDataThatFollows()
        {
            var m = new Memory();
            // A type 04 record sets the upper 16 bits of the address for the data records after
            // it. Here 0x0001 shifted by 16 gives 0x10000, where the four bytes land. A null
            // result from ParseIntelHex means success.
            Assert.Null(m.ParseIntelHex(new[] { ":020000040001F9", ":0400000001020304F2", ":00000001FF" }));
            var s = Assert.Single(m.dataSegments);
            Assert.Equal(0x10000u, s.Address);
            Assert.Equal(new byte[] { 1, 2, 3, 4 }, s.Data);
        }

        [Fact]
        public void BadRecordsAreReportedWithTheirLine()
        {
            var checksum = new Memory().ParseIntelHex(new[] { ":040000000C94340028", ":020004000C945B", ":00000001FF" });
            Assert.Equal(Hex._CHECKSUM_ERROR, checksum.errorType);
            Assert.Equal(2u, checksum.lineNum);

            var noEof = new Memory().ParseIntelHex(new[] { ":040000000C94340028" });
            Assert.NotNull(noEof);

            var type = new Memory().ParseIntelHex(new[] { ":00000006FA", ":00000001FF" });
            Assert.Equal(Hex._RECORD_ERROR, type.errorType);
        }

        [Fact]
        public void SketchAndBootloaderMergeIntoOneImage()
        {
            var boot = new Memory();
            Assert.Null(boot.ParseIntelHex(Optiboot));
            var sketch = new Memory();
            Assert.Null(sketch.ParseIntelHex(new[] { ":040000000C94340028", ":020004000C945A", ":00000001FF" }));
            // touching records join into one segment
            Assert.Equal(new byte[] { 0x0C, 0x94, 0x34, 0x00, 0x0C, 0x94 }, Assert.Single(sketch.dataSegments).Data);

            var merged = new Memory();
            foreach (var s in boot.dataSegments.Concat(sketch.dataSegments)) merged.AddBinary(s.Address, s.Data);
            // 0x7E00 already holds bootloader bytes, so adding data over it throws instead of
            // overwriting.
            Assert.Throws<System.InvalidOperationException>(() => merged.AddBinary(0x7E00, new byte[] { 0 }));

            // Gaps are filled with the given 0xFF. The sketch covers bytes 0 to 5, so byte 6 is
            // fill.
            byte[] image = merged.ToBinary(0, 0x8000, 0xFF);
            Assert.Equal(0x0C, image[0]);
            Assert.Equal(0xFF, image[6]);
            Assert.Equal(0x11, image[0x7E00]);
            // optiboot's version record overwrites the last two bytes of its code
            Assert.Equal(new byte[] { 4, 4 }, image.Skip(0x7FFE).ToArray());

            var w = new StringWriter();
            merged.DumpIntelHex(w, 16);
            var again = new Memory();
            Assert.Null(again.ParseIntelHex(w.ToString().Split('\n')));
            Assert.Equal(merged.ToBinary(0, 0x8000, 0xFF), again.ToBinary(0, 0x8000, 0xFF));
            Assert.Equal(":060000000C9434000C9486", w.ToString().Split('\n')[0]);
        }
    }
}
