/*
 * Runs guided meter test procedures on a background thread and reports progress through State,
 * Message, Countdown and Running, which the procedure thread writes and callers poll. Run picks
 * the procedure from the TaskId and starts it. Close sets a kill flag that every wait loop checks
 * each 10 ms, then waits up to 500 ms for Running to clear before aborting the thread. The leak
 * procedure draws a vacuum, shuts the pump and watches for a pressure rise for ten seconds. The
 * weekly smoke check waits for the smoke meter to connect and for an opacity reading.
 */
using AutoGasLib;
using GasLibVb;
using System;
using System.Threading;

namespace GasMeterTasks
{

    public enum TaskId
    {
        /// <summary>
        /// Numbering starts at 1, so a zero TaskId matches no case in Run and starts nothing.
        /// </summary>
        LeakCheck = 1,
        WeeklyCheck,
    }

    public class MeterTask
    {
        private GasEventType state;
        private Thread thread;
        private CGasMeter meter;
        private TaskId id;
        private bool isKill;
        private bool isRunning;
        private string message;
        private int countdown;

        public MeterTask(CGasMeter meter, TaskId id)
        {
            // State stays EVENT_FAILED until a procedure sets EVENT_INPROGRESS, and a countdown of
            // -1 means no timer is active.
            state = GasEventType.EVENT_FAILED;
            this.id = id;
            this.meter = meter;
            isKill = false;
            isRunning = false;
            message = "";
            countdown = -1;
        }

        public GasEventType State { get { return state; } }
        public TaskId Id { get { return id; } }
        public bool Running { get { return isRunning; } }
        public string Message { get { return message; } }
        public int Countdown { get { return countdown; } }

        // Start the task procedure in a new thread
        public void Run()
        {
            TaskId id = Id;
            switch (id)
            {
                case TaskId.LeakCheck:
                    thread = new Thread(LeakTestProcedure);
                    break;
                case TaskId.WeeklyCheck:
                    thread = new Thread(WeeklySmokeCheckProcedure);
                    break;
                // For an unknown id, no thread is started and the thread field keeps whatever it
                // held before.
                default:
                    return;
            }
            thread.Start();
        }

        // close attempt to terminate task thread in 500ms 
        public void Close()
        {
            // send kill flag so that thread will going to end 
            isKill = true;

            // wait up to 500 ms for the kill to propagate
            DateTime dt = DateTime.Now.AddMilliseconds(500);
            long ticks = dt.Ticks;
            // Compares raw ticks against a deadline fixed once, and leaves early as soon as the
            // procedure clears Running.
            while (DateTime.Now.Ticks < ticks)
            {
                if (!isRunning) break;
                Thread.Sleep(10);
            }

            // if still running, kill the thread ourselves
            if (isRunning && thread != null)
            {
                // Exceptions from Abort are swallowed, so Close does not throw from here.
                try { thread.Abort(); }
                catch { }
            }
        }

        private void LeakTestProcedure()
        {
            isRunning = true;
            state = GasEventType.EVENT_INPROGRESS;
            // Selecting the exhaust inlet and starting the pump draws the vacuum that the next
            // loop waits for.
            meter.GasInlet = GasInletType.ExhaustGas;
            meter.Pump = true;
            long lookTime = -1;
            countdown = -1;
            bool killed = false;
            bool failed = false;

            // attach stopper
            message = "Attach stopper onto sampling probe";
            // Waits until the vacuum pressure reading falls to 780 or below, which the prompt ties
            // to the stopper sealing the probe.
            while (meter.GasData.VacuumPressure > 780)
            {
                if (isKill) { killed = true; break; }
                Thread.Sleep(10);
            }

            if (!killed)
            {
                float startVacuum;
                long lt = DateTime.Now.AddSeconds(10).Ticks;
                lookTime = lt;
                startVacuum = meter.GasData.VacuumPressure;
                // The pump stops only after startVacuum is recorded, so any leak shows as a rise
                // from that baseline; for example, a start of 600 fails once the reading goes
                // above 760.
                meter.Pump = false;

                countdown = 10;
                message = "Keep sampling probe shut";
                while (DateTime.Now.Ticks < lookTime)
                {
                    // fail test if pressure rises 160mmHg
                    if (meter.GasData.VacuumPressure > (startVacuum + 160)) { failed = true; break; }
                    // Ticks are 100 ns, so dividing by 10,000,000 gives whole seconds, truncated:
                    // 7.5 s left is 75,000,000 ticks, giving a countdown of 7.
                    long _dt = (long)((lookTime - DateTime.Now.Ticks) / 10000000);
                    if (_dt < 0) _dt = 0;
                    countdown = (int)_dt;
                    if (isKill) { killed = true; break; }
                    Thread.Sleep(10);
                }
            }

            if (killed)
            {
                // The pump is switched off again because a kill during the first loop arrives
                // while it is still running.
                meter.Pump = false;
                message = "Leak test failed";
                state = GasEventType.EVENT_ABORTED;
            }
            else if (failed)
            {
                state = GasEventType.EVENT_FAILED;
            }
            else
            {
                message = "Leak test passed";
                state = GasEventType.EVENT_PASSED;
            }
            // Running is cleared last, so a poller that sees it false also sees the final state.
            isRunning = false;
        }

        private void WeeklySmokeCheckProcedure()
        {
            isRunning = true;
            state = GasEventType.EVENT_INPROGRESS;
            countdown = -1;
            message = "Turn on Smoke Meter";
            bool killed = false;

            // Send message to Connect to the Smoke Meter
            while (!meter.GasStatus.SmokeMeterConnected) {   
                if (isKill) { killed = true; break; }
                Thread.Sleep(10);
            }

            if (!killed)
            {
                message = "Insert Smoke Filter";

                // Waits until the smoke opacity reading reaches 2 or more.
                while(meter.GasData.SmokeOpacity.val < 2) {
                    if (isKill) { killed = true; break; }
                    Thread.Sleep(10);
                }
            }

            if (!killed)
            {
                message = "Reading filter value...";
                // After a fixed two-second pause the opacity is read, and the task passes whatever
                // the value is.
                System.Threading.Thread.Sleep(2000);
                float val;

                val = meter.GasData.SmokeOpacity.val;
                state = GasEventType.EVENT_PASSED;
            }
            else
            {
                state = GasEventType.EVENT_ABORTED;
            }
            isRunning = false;
        }
    }


}
