/*
 * Tests the VelveRia helpers with xUnit: byte-order conversion both ways, two point orderings, a
 * cross-thread text setter, a quad builder, and how scan data shows in a WinForms PropertyGrid.
 * The conversion tests check each value byte by byte. For the overloads that take the index by
 * ref, they also check that the index ends just past the last byte read. The cross-thread test
 * runs its own STA thread with a message loop and waits for the form's Load before it touches the
 * control. It then closes the form through Invoke so that the loop and the thread end.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using VelveRia;
using Xunit;
using E = VelveRia.NORVATEC_ConvertBytes.Endian;

namespace VelveRia.Tests
{
    public class VelveRiaTests
    {
        [Fact]
        public void ConvertBytes_ReadsBothEndiansAndWalksTheIndex()
        {
            byte[] data = { 0x12, 0x34, 0x56, 0x78, 0x9A, 0xBC, 0xDE, 0xF0 };
            Assert.Equal(0x1234, NORVATEC_ConvertBytes.ToInt16(data, 0, E.BigEndian));
            Assert.Equal(0x3412, NORVATEC_ConvertBytes.ToInt16(data, 0, E.LittleEndian));
            // At offset 6, little-endian reads DE then F0 as 0xF0DE; its top bit is set, so the
            // expected short is negative and needs the unchecked cast.
            Assert.Equal(unchecked((short)0xF0DE), NORVATEC_ConvertBytes.ToInt16(data, 6, E.LittleEndian));
            Assert.Equal(0x12345678, NORVATEC_ConvertBytes.ToInt32(data, 0, E.BigEndian));
            // Bytes 4 to 7 are 9A BC DE F0, and little-endian puts the last one highest, giving
            // 0xF0DEBC9A.
            Assert.Equal(0xF0DEBC9Au, NORVATEC_ConvertBytes.ToUInt32(data, 4, E.LittleEndian));
            Assert.Equal(0x123456789ABCDEF0L, NORVATEC_ConvertBytes.ToInt64(data, 0, E.BigEndian));
            Assert.Equal(0xF0DEBC9A78563412UL, NORVATEC_ConvertBytes.ToUInt64(data, 0, E.LittleEndian));
            Assert.Equal((ushort)0xBC9A, NORVATEC_ConvertBytes.ToUInt16(data, 4, E.LittleEndian));

            // Each ref overload moves index on by the width it read: 2, then 4 (reading 56 78 9A
            // BC from offset 2), then 2, ending at 8.
            int index = 0;
            Assert.Equal((ushort)0x1234, NORVATEC_ConvertBytes.ToUInt16(data, ref index, E.BigEndian));
            Assert.Equal(0x56789ABC, NORVATEC_ConvertBytes.ToInt32(data, ref index, E.BigEndian));
            Assert.Equal(unchecked((short)0xF0DE), NORVATEC_ConvertBytes.ToInt16(data, ref index, E.LittleEndian));
            Assert.Equal(8, index);
            index = 0;
            Assert.Equal(0x123456789ABCDEF0UL, NORVATEC_ConvertBytes.ToUInt64(data, ref index, E.BigEndian));
            Assert.Equal(8, index);
            // A 4-byte read at offset 6 needs bytes 6 to 9 of an 8-byte array; the expected
            // failure is IndexOutOfRangeException, not an argument exception.
            Assert.Throws<IndexOutOfRangeException>(() => NORVATEC_ConvertBytes.ToInt32(data, 6, E.BigEndian));
        }

        [Fact]
        public void ConvertBytes_WriteBytesOfEveryWidthReadsBack()
        {
            // WriteBytes returns the index after what it wrote, and each literal's type picks the
            // overload and so the width: 2, 2, 4, 4, 8 and 8 bytes sum to 28, leaving two of the
            // 30 bytes unused.
            var buf = new byte[30];
            int at = NORVATEC_ConvertBytes.WriteBytes(buf, 0, E.BigEndian, (short)-2);
            at = NORVATEC_ConvertBytes.WriteBytes(buf, at, E.LittleEndian, (ushort)0xBEEF);
            at = NORVATEC_ConvertBytes.WriteBytes(buf, at, E.BigEndian, -123456);
            at = NORVATEC_ConvertBytes.WriteBytes(buf, at, E.LittleEndian, 0xCAFEBABEu);
            at = NORVATEC_ConvertBytes.WriteBytes(buf, at, E.BigEndian, -1234567890123L);
            at = NORVATEC_ConvertBytes.WriteBytes(buf, at, E.LittleEndian, 0x0102030405060708UL);
            Assert.Equal(28, at);
            // -2 as a big-endian short is FF FE, and 0xBEEF follows little-endian as EF BE.
            Assert.Equal(new byte[] { 0xFF, 0xFE, 0xEF, 0xBE }, buf.Take(4).ToArray());
            int i = 0;
            Assert.Equal(-2, NORVATEC_ConvertBytes.ToInt16(buf, ref i, E.BigEndian));
            Assert.Equal(0xBEEF, NORVATEC_ConvertBytes.ToUInt16(buf, ref i, E.LittleEndian));
            Assert.Equal(-123456, NORVATEC_ConvertBytes.ToInt32(buf, ref i, E.BigEndian));
            Assert.Equal(0xCAFEBABEu, NORVATEC_ConvertBytes.ToUInt32(buf, ref i, E.LittleEndian));
            Assert.Equal(-1234567890123L, NORVATEC_ConvertBytes.ToInt64(buf, ref i, E.BigEndian));
            Assert.Equal(0x0102030405060708UL, NORVATEC_ConvertBytes.ToUInt64(buf, ref i, E.LittleEndian));
        }

        [Fact]
        public void PointComparer_OrdersByXThenY()
        {
            // Two points share X = 1, so their order rests on Y alone: -2 before 5.
            var points = new List<Point> { new Point(3, 1), new Point(1, 5), new Point(1, -2), new Point(2, 0) };
            points.Sort(new NORVATEC_PointComparer());
            Assert.Equal(new[] { new Point(1, -2), new Point(1, 5), new Point(2, 0), new Point(3, 1) }, points);
        }

        [Fact]
        public void PointSort_OrdersByTheChosenAxis()
        {
            // Sorting the same list twice shows that the mode alone picks the axis: by X the order
            // is 1, 2, 3, and by Y it is -4, 1, 5.
            var points = new ArrayList { new Point(3, 1), new Point(1, 5), new Point(2, -4) };
            points.Sort(new NORVATEC_PointSort(NORVATEC_PointSort.Mode.X));
            Assert.Equal(new object[] { new Point(1, 5), new Point(2, -4), new Point(3, 1) }, points.ToArray());
            points.Sort(new NORVATEC_PointSort(NORVATEC_PointSort.Mode.Y));
            Assert.Equal(new object[] { new Point(2, -4), new Point(3, 1), new Point(1, 5) }, points.ToArray());
        }

        [Fact]
        public void Invokeing_SetsTextFromAnotherThread()
        {
            var ready = new ManualResetEventSlim();
            Form form = null;
            TextBox box = null;
            // The form and the box are created on this thread, so they belong to it and not to the
            // test thread.
            var ui = new Thread(() =>
            {
                form = new Form();
                box = new TextBox();
                form.Controls.Add(box);
                form.Load += (s, e) => ready.Set();
                Application.Run(form);
            });
            // WinForms controls need a single-threaded apartment.
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            // Load fires once the form's window exists, so later Invoke calls have a handle to
            // marshal to; the time limit stops a hung UI thread from stalling the run.
            Assert.True(ready.Wait(TimeSpan.FromSeconds(20)));

            // This precondition makes sure that SetText really has to cross threads.
            Assert.True(box.InvokeRequired);
            new NORVATEC_Invokeing().SetText(box, "set from a worker");
            Assert.Equal("set from a worker", (string)box.Invoke(new Func<string>(() => box.Text)));

            // Closing the only form ends Application.Run, which lets the thread finish so Join
            // returns true.
            form.Invoke(new Action(form.Close));
            Assert.True(ui.Join(TimeSpan.FromSeconds(20)));
        }

        [Fact]
        public void Quads_NewQuadTakesEveryCorner()
        {
            // newQuad is called on a default value, and its arguments give x, y, z and then colour
            // for each of the four corners in turn.
            var q = default(NORVATEC3Dvisualisation.NORVATEC3D.Quads).newQuad(
                1, 2, 3, Color.Red, 4, 5, 6, Color.Green, 7, 8, 9, Color.Blue, 10, 11, 12, Color.White);
            Assert.Equal(new[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12 },
                new[] { q.P1x, q.P1y, q.P1z, q.P2x, q.P2y, q.P2z, q.P3x, q.P3y, q.P3z, q.P4x, q.P4y, q.P4z });
            Assert.Equal(new[] { Color.Red, Color.Green, Color.Blue, Color.White }, new[] { q.P1c, q.P2c, q.P3c, q.P4c });
        }

        [Fact]
        public void Scandata_ShowsInAPropertyGridByCategory()
        {
            var scan = new NORVATEC_Laserdevices.Scandata
            {
                Versionnumber = 1,
                DeviceStatus = NORVATEC_Laserdevices.DeviceStatus.Pollution_Warning,
                Scan_Frequency = NORVATEC_Laserdevices.Scanfrequencies._50Hz,
                Time_Since_Startup = new NORVATEC_Laserdevices.LMD_Time { Days = 2, Hours = 3, Minutes = 4, Seconds = 5, Milliseconds = 6, Microseconds = 7 }
            };
            using (var grid = new PropertyGrid())
            {
                grid.SelectedObject = scan;
                // The grid lays the object out by category, so walking up from the selected item
                // reaches the root, whose children are the categories.
                GridItem root = grid.SelectedGridItem;
                while (root.Parent != null) root = root.Parent;
                // ToDictionary throws on a repeated label, so each category name, and each
                // property label in the categories read below, must be unique.
                var categories = root.GridItems.Cast<GridItem>().ToDictionary(c => c.Label);
                Assert.Contains("Status Info", categories.Keys);
                Assert.Contains("Error Handling", categories.Keys);
                var status = categories["Status Info"].GridItems.Cast<GridItem>().ToDictionary(g => g.Label, g => g.Value);
                // Expected: days, then hours:minutes:seconds, then milliseconds and microseconds
                // after slashes, with no zero padding.
                Assert.Equal("2 days - 3:4:5/6/7", status["Time_Since_Startup"]);
                var frequencies = categories["Frequencies"].GridItems.Cast<GridItem>().ToDictionary(g => g.Label, g => g.Value);
                // The enum value shows as its member name, underscore included.
                Assert.Equal("_50Hz", frequencies["Scan_Frequency"]);
                var device = categories["Device Information"].GridItems.Cast<GridItem>().Select(g => g.Label).ToList();
                Assert.Contains("DeviceStatus", device);
            }
            // No two properties may share a display name, even in different categories.
            var labels = TypeDescriptor.GetProperties(scan).Cast<PropertyDescriptor>().Select(p => p.DisplayName);
            Assert.Empty(labels.GroupBy(l => l).Where(g => g.Count() > 1).Select(g => g.Key));
        }
    }
}
