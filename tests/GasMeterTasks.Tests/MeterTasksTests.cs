using System;
using System.Threading;
using AutoGasLib;
using GasLibVb;
using GasMeterTasks;
using Xunit;

namespace GasMeterTasks.Tests
{
    public class MeterTasksTests
    {
        static bool WaitFor(Func<bool> condition, double seconds)
        {
            DateTime deadline = DateTime.Now.AddSeconds(seconds);
            while (!condition())
            {
                if (DateTime.Now > deadline) return false;
                Thread.Sleep(50);
            }
            return true;
        }

        /// <summary>
        /// Runs MeterTasks.RunLeakTest against the simulated analyser with the stopper fitted and
        /// the given leak into the sealed line, and returns the state the task ends in.
        /// </summary>
        static GasEventType RunLeakTest(float leakRate)
        {
            // The meter is created right after Open: the stream drops a link without traffic.
            CComStream comm = new CComStream(null, 115200, null, null, null, null, null, 0);
            Assert.Equal(1, comm.Open(Channels.SIMULATOR));
            CGasMeter meter = new CGasMeter(ref comm, "TESTER", "");
            MeterTasks tasks = new MeterTasks(meter);
            try
            {
                Simulator sim = comm.GetSimulator();
                sim.ProbeSealed = true;
                sim.LeakRate = leakRate;
                Assert.True(WaitFor(() => meter.LoginState == GALoginState.LoginOK && meter.GasData.VacuumPressure > 0, 10));

                MeterTask task = tasks.RunLeakTest();
                Assert.True(WaitFor(() => task.Message != "", 5), "leak test task never started");
                Assert.True(WaitFor(() => !task.Running, 20), "leak test task never ended");
                return task.State;
            }
            finally
            {
                tasks.Close();
                meter.Close();
                comm.Close();
            }
        }

        [Fact]
        public void RunLeakTestEndsInTheResultOfThePressureReadings()
        {
            // 2 mbar/s rises 20 mbar in the 10 s hold; 100 mbar/s passes the 160 mbar limit in a few seconds.
            Assert.Equal(GasEventType.EVENT_PASSED, RunLeakTest(2));
            Assert.Equal(GasEventType.EVENT_FAILED, RunLeakTest(100));
        }
    }
}
