using System;
using System.Collections.Generic;
using System.Linq;

namespace AutoGasLib
{
    /// <summary>
    /// An ordered list of calibration steps with a cursor (index) and started, finished and
    /// cancelled flags; every cursor move raises OnStepChange.
    /// </summary>
    public class SmokeCalibProcedure
    {
        private string title;                             // Procedure Title
        private string description;                       // Procedure description.
        private bool isStarted;                           // Flag marking that the test proecdure has been started and is running.
        private bool isCancelled;                         // Flag marking the test procedure is cancelled. 
        private bool isFinished;                          // Flag marking the test procedure is finished.
        private List<SmokeCalibStep> steps;               // The procedure steps which will be iterated.                
        /// <summary>
        /// -1 only while the list is empty; the first AddStep sets it to 0.
        /// </summary>
        private int index;                                // The index of the iterator. Essntially the current step.

        // Smoke Calib callbacks.
        public delegate void EventOnTestStart();
        public delegate void EventOnTestFinish();
        public delegate void EventOnTestCancel();
        public delegate void EventOnStepChange(SmokeCalibStep lastStep, SmokeCalibStep newStep);


        // Events
        public event EventOnTestStart OnTestStart;
        public event EventOnTestFinish OnTestFinish;
        public event EventOnTestCancel OnTestCancel;
        public event EventOnStepChange OnStepChange;

        /// <summary>
        /// Contructor that initialises the default values.
        /// </summary>
        public SmokeCalibProcedure()
        {
            Init();
        }

        /// <summary>
        /// Contructor that initialises the default values.
        /// </summary>
        public SmokeCalibProcedure(string title, string description)
        {
            Init();
            this.title = title;
            this.description = description;
        }

        /// <summary>
        /// Initialises the default and start values of the smoke calib procedure class instance.
        /// </summary>
        private void Init()
        {
            steps = new List<SmokeCalibStep>();
            index = -1;
            title = "";
            description = "";
            isStarted = false;
            isCancelled = false;
            isFinished = false;
            // The list is still empty here, so Current is null and this does nothing.
            ResetStartTime();
        }

        /// <summary>
        /// Gets and sets the smoke calib test procedure title.
        /// </summary>
        public String Title
        {
            get { return title; }
            set { title = value; }
        }

        /// <summary>
        /// Gets and sets the smoke calib test procedure description.
        /// </summary>
        public String Description
        {
            get { return description; }
            set { description = value; }
        }

        /// <summary>
        /// Gets the index of the currently active iterator element, i.e. current step
        /// </summary>
        public Int32 Index
        {
            get { return index; }
        }

        /// <summary>
        /// Resets the test step timers and sets the state back to idle
        /// </summary>
        private void ResetStartTime()
        {
            // The current step's timer and state are reset, so callers must move index first.
            if (Current != null)
            {
                Current.SecElapsed = 0;
                Current.State = TestStepState.IDLE;
            }
        }

        /// <summary>
        /// Jumps to a given step.
        /// </summary>
        public SmokeCalibStep Jump(SmokeCalibStepType type)
        {
            // An unknown type returns null without moving the cursor or raising an event.
            Int32 idx = FindStep(type);
            if (idx != -1)
            {
                SmokeCalibStep last = Current;
                index = idx;
                // This runs even when jumping to the step already current, which restarts its
                // timer and still raises OnStepChange. Listeners see the new step already idle
                // with zero elapsed seconds.
                ResetStartTime();
                NotifyChange(last, Current);
                return Current;
            }

            return null;
        }

        /// <summary>
        /// Adds a step the test procedure
        /// </summary>
        public SmokeCalibStep AddStep(SmokeCalibStepType type)
        {
            return AddStep(type, null);
        }

        /// <summary>
        /// Adds a step the test procedure
        /// </summary>
        public SmokeCalibStep AddStep(SmokeCalibStepType type, String message)
        {
            // Step types are unique. Adding one that is already present returns the existing step,
            // and the message argument is then ignored.
            int idx = FindStep(type);
            SmokeCalibStep step;
            if (idx != -1)
            {
                // step in buffer,
                step = steps[idx];
            }
            else
            {
                // step not in buffer, add it
                step = new SmokeCalibStep(type, message);
                steps.Add(step);
                // Only the first added step becomes current; later additions leave the cursor
                // where it is.
                if (index == -1)
                    index = 0;
            }

            return step;
        }

        /// <summary>
        /// Find a step type in the procedure list of steps and return it.
        /// </summary>
        public Int32 FindStep(SmokeCalibStepType type)
        {
            // The first match is returned. AddStep keeps types unique, so it is also the only
            // match.
            for (int i = 0; i < steps.Count; i++)
                if (steps[i].Value == type)
                    return i;

            return -1;
        }

        /// <summary>
        /// Find and return the smoke calib step by its step type.
        /// </summary>
        public SmokeCalibStep FindStepObject(SmokeCalibStepType type)
        {
            int idx = FindStep(type);
            if (idx < 0)
                return null;

            return GetStep(idx);
        }

        /// <summary>
        /// Get a step based on its index.
        /// </summary>
        public SmokeCalibStep GetStep(Int32 index)
        {
            if (index >= 0 && index < steps.Count)
                return steps[index];

            return null;
        }

        /// <summary>
        /// Removes a step type from the procedure steps.
        /// </summary>
        public void RemoveStep(SmokeCalibStepType type)
        {
            int idx = FindStep(type);
            if (idx != -1)
            {
                steps.RemoveAt(idx);
                // If the current step is removed, the cursor falls back one step. At index 0 it
                // stays, so the following step becomes current. If the list empties, index stays 0
                // and Current is null.
                if (index == idx && index > 0)
                    index--;
            }
        }

        /// <summary>
        /// Executes the callback to notify the event of a step change.
        /// </summary>
        private void NotifyChange(SmokeCalibStep last, SmokeCalibStep current)
        {
            if (OnStepChange != null)
                OnStepChange(last, current);
        }

        /// <summary>
        /// Trigger the smoke calib test procedure to begin.
        /// </summary>
        public void Start()
        {
            // Start is ignored while a run is active. Finish clears isStarted, so a finished run
            // can be started again; Cancel does not.
            if (!isStarted)
            {
                int old = index;
                // Start always restarts from the first step, and no step timer is reset here.
                index = 0;
                isStarted = true;
                isFinished = false;
                isCancelled = false;

                // OnTestStart fires before the step change. Listeners then get the previous step
                // (null if there was none) and the first step, which may be the same object.
                if (OnTestStart != null)
                    OnTestStart();

                NotifyChange(GetStep(old), GetStep(index));
            }
        }

        /// <summary>
        /// Set's the smoke calib test procedure end state.
        /// </summary>
        public void Finish()
        {
            if (!isFinished)
            {
                isStarted = false;
                isFinished = true;
                isCancelled = false;

                if (OnTestFinish != null)
                    OnTestFinish();
            }
        }

        /// <summary>
        /// Forcefully and instantly cancels the smoke calib procedure.
        /// </summary>
        public void Cancel()
        {
            // Cancel is not guarded, so each call raises OnTestCancel. It leaves isStarted and
            // isFinished unchanged.
            isCancelled = true;

            if (OnTestCancel != null)
                OnTestCancel();
        }

        /// <summary>
        /// Returns true if the smoke calib test procedure has begun.
        /// </summary>
        public Boolean Started
        {
            get { return isStarted; }
        }

        /// <summary>
        /// Returns true if the smoke calib test procedure has been cancelled.
        /// </summary>
        public Boolean Cancelled
        {
            get { return isCancelled; }
        }

        /// <summary>
        /// Returns true if the smoke calib test procedure has reached its finish state.
        /// </summary>
        public Boolean Finished
        {
            get { return isFinished; }
        }

        /// <summary>
        /// Returns the current step under the iterator.
        /// </summary>
        public SmokeCalibStep Current
        {
            get
            {
                if (index >= 0 && index < steps.Count )
                    return steps[index];

                return null;
            }
        }

        /// <summary>
        /// Retruns the previous step based on the iterator pos behind 'one'.
        /// </summary>
        public SmokeCalibStep Previous
        {
            get
            {
                if (index - 1 >= 0 && index - 1 < steps.Count)
                    return steps[index - 1];

                return null;
            }
        }

        /// <summary>
        /// Returns the next test step in the iterator, i.e current step under the iterator is step before this one.
        /// </summary>
        public SmokeCalibStep Next
        {
            get
            {
                // With index -1 this still yields steps[0] when the list has one, while Previous
                // yields null.
                if (index + 1 >= 0 && index + 1 < steps.Count)
                    return steps[index + 1];

                return null;
            }
        }

        /// <summary>
        /// Increments the iterator, i.e. the current step.
        /// </summary>
        public SmokeCalibStep Increment()
        {
            // At the last step (or on an empty list) nothing changes and no event fires. The
            // unchanged Current is returned.
            if (index + 1 < steps.Count)
            {
                SmokeCalibStep last = Current;
                index++;
                ResetStartTime();
                NotifyChange(last, Current);
            }

            return Current;
        }

        /// <summary>
        /// Decrements the iterator, i.e. the current step.
        /// </summary>
        public SmokeCalibStep Decrement()
        {
            // At the first step nothing changes and no event fires.
            if (index - 1 >= 0)
            {
                SmokeCalibStep last = Current;
                index--;
                ResetStartTime();
                NotifyChange(last, Current);
            }

            return Current;
        }

        /// <summary>
        /// Returns the smoke calib procedure steps list.
        /// </summary>
        public List<SmokeCalibStep> Steps
        {
            // This is the live list. Adding or removing through it bypasses the cursor adjustments
            // made by AddStep and RemoveStep.
            get { return steps; }
        }

        /// <summary>
        /// Generates a standard, default a smoke calib test procedure and populates its steps.
        /// </summary>
        public static SmokeCalibProcedure GenerateProcedure()
        {
            // The order of the AddStep calls below is the order in which the steps run.
            SmokeCalibProcedure p = new SmokeCalibProcedure("", "");
            p.AddStep(SmokeCalibStepType.UserInputs);
            p.AddStep(SmokeCalibStepType.ConnectionCheck);
            p.AddStep(SmokeCalibStepType.MeterReadyCheck);
            p.AddStep(SmokeCalibStepType.CleanSmokeBench);
            p.AddStep(SmokeCalibStepType.RemoveFilter);
            p.AddStep(SmokeCalibStepType.ZeroSmoke1);           
            p.AddStep(SmokeCalibStepType.CmdDetectorInitialise);
            p.AddStep(SmokeCalibStepType.ZeroSmoke2);
            p.AddStep(SmokeCalibStepType.CmdSetReference);
            p.AddStep(SmokeCalibStepType.ZeroSmoke3);           
            p.AddStep(SmokeCalibStepType.CheckDirtiness);
            p.AddStep(SmokeCalibStepType.InsertFilter1);             
            p.AddStep(SmokeCalibStepType.InsertFilter2);           
            p.AddStep(SmokeCalibStepType.InsertFilter3);                       
            p.AddStep(SmokeCalibStepType.Result);
            p.AddStep(SmokeCalibStepType.ApplyCalibration);
            p.AddStep(SmokeCalibStepType.PrintReport);
            // Nothing can have subscribed yet, so this only resets the first step's timer and
            // state without raising an event.
            p.Jump(SmokeCalibStepType.UserInputs);
            return p;
        }
    }
}
