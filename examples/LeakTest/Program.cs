/*
 * Opens the simulator channel, attaches a meter to it, fits the sealed probe and optionally sets
 * the leak rate, then polls every 50 ms, for up to 10 seconds, until the meter is logged in and
 * reports a positive line pressure. It then starts the leak test through MeterTasks and polls the
 * task every 100 ms while it runs. After it ends, it prints the outcome, closes everything and
 * returns 0 for a pass, 1 for any other final state, or 2 when the channel or the simulator fails.
 */
using System;
using System.Globalization;
using System.Threading;
using AutoGasLib;
using GasLibVb;
using GasMeterTasks;

namespace LeakTest
{
    /// <summary>
    /// Connects a CGasMeter to the simulated analyser with the leak-check stopper fitted, runs
    /// MeterTasks.RunLeakTest and prints its outcome. Optional argument: the leak into the sealed
    /// line in mbar/s (default: the simulator's own).
    /// </summary>
    class Program
    {
        static int Main(string[] args)
        {
            CComStream comm = new CComStream(null, 115200, null, null, null, null, null, 0);
            if (comm.Open(Channels.SIMULATOR) != 1)
            {
                Console.WriteLine("Could not open the simulator channel.");
                return 2;
            }
            // Created straight after Open: the stream drops a link that carries no data.
            CGasMeter meter = new CGasMeter(ref comm, "LEAKTEST", "");
            Simulator sim = comm.GetSimulator();
            sim.ProbeSealed = true;
            // Parsing with the invariant culture makes "0.5" mean half a mbar/s on any system
            // locale; a malformed argument throws before the test starts.
            if (args.Length > 0) sim.LeakRate = float.Parse(args[0], CultureInfo.InvariantCulture);

            DateTime deadline = DateTime.Now.AddSeconds(10);
            // Both conditions are needed, so the pressure printed below is an actual reading
            // rather than the value from before login.
            while (meter.LoginState != GALoginState.LoginOK || meter.GasData.VacuumPressure <= 0)
            {
                if (DateTime.Now > deadline)
                {
                    Console.WriteLine("No answer from the simulator.");
                    meter.Close();
                    comm.Close();
                    return 2;
                }
                Thread.Sleep(50);
            }
            Console.WriteLine("Connected to {0}, line at {1:0} mbar, leak {2:0.0} mbar/s.",
                              comm.testDev, meter.GasData.VacuumPressure, sim.LeakRate);

            MeterTasks tasks = new MeterTasks(meter);
            MeterTask task = tasks.RunLeakTest();
            string last = null;
            while (task.Message == "") Thread.Sleep(10);
            while (task.Running)
            {
                // A negative countdown means none is shown; message M with countdown 12 gives "M
                // (12)". A line is printed only when this text changes, so the pressure column
                // shows the pressure at each change.
                string line = task.Message + (task.Countdown >= 0 ? " (" + task.Countdown + ")" : "");
                if (line != last) Console.WriteLine("{0,6:0} mbar  {1}", meter.GasData.VacuumPressure, line);
                last = line;
                Thread.Sleep(100);
            }

            string outcome;
            switch (task.State)
            {
                case GasEventType.EVENT_PASSED: outcome = "PASSED"; break;
                case GasEventType.EVENT_FAILED: outcome = "FAILED"; break;
                case GasEventType.EVENT_ABORTED: outcome = "ABORTED"; break;
                default: outcome = "UNKNOWN"; break;
            }
            Console.WriteLine("{0,6:0} mbar  Leak test {1}", meter.GasData.VacuumPressure, outcome);

            // Shut down in the reverse order of creation: the tasks, then the meter, then the
            // stream they use.
            tasks.Close();
            meter.Close();
            comm.Close();
            return task.State == GasEventType.EVENT_PASSED ? 0 : 1;
        }
    }
}
