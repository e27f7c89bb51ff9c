/*
 * Holds one leak-check task for a meter and registers it in a list. RunLeakTest starts that task
 * and returns it so the caller can poll its progress. Close closes every listed task and swallows
 * exceptions, so one failure doesn't stop the rest.
 */
using System.Collections.Generic;
using GasLibVb;

namespace GasMeterTasks
{
    public class MeterTasks
    {
        private CGasMeter meter;
        private List<MeterTask> tasks;
        private MeterTask leakTest;

        public MeterTasks(CGasMeter meter)
        {
            tasks = new List<MeterTask>();
            this.meter = meter;
            leakTest = new MeterTask(meter, TaskId.LeakCheck);
            tasks.Add(leakTest);
        }
        public MeterTask RunLeakTest()
        {
            if(leakTest != null) leakTest.Run();
            return leakTest;
        }
        public void Close()
        {
            for (int i = 0; i < tasks.Count; i++) {
                if (tasks[i] != null) {
                    try { tasks[i].Close(); }
                    catch { }
                }
            }
        }
    }
}
