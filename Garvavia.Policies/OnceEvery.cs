/*
 * Runs a delegate at most once per time window: the first Apply runs it at once, and later calls
 * run it only when the period since the last run has passed. Reset clears this state, so the next
 * Apply runs immediately.
 */
using System;

namespace Garvavia.Policies
{
    public class OnceEvery
    {
        public delegate void EmptyToEmptyDelegate();
        DateTime m_LastSuccess;
        bool m_HasSucceeded = false;
        bool m_InApplyFlag = false;
        bool m_ResetInApplyFlag = false;
        TimeSpan m_PeriodToDisallow;

        public bool isSet
        {
            get
            {
                return m_HasSucceeded;
            }
        }

        /// <summary>
        /// Defaults to 24 hours
        /// </summary>
        public OnceEvery()
        {
            m_PeriodToDisallow = TimeSpan.FromDays(1);
        }

        public OnceEvery(TimeSpan periodToBlock)
        {
            m_PeriodToDisallow = periodToBlock;
        }

        public void Apply(EmptyToEmptyDelegate toRun)
        {
            if (!m_HasSucceeded)
            {
                m_HasSucceeded = true;
                // Stamped before toRun, so the window counts from the start of the run, and an
                // exception from toRun still counts as a run.
                m_LastSuccess = DateTime.Now;
                toRun();
                return;
            }

            // Strict comparison: with a one-day period, a call exactly one day after the last run
            // is still blocked.
            if (m_LastSuccess + m_PeriodToDisallow < DateTime.Now)
            {
                m_LastSuccess = DateTime.Now;
                m_InApplyFlag = true;
                toRun();
                m_InApplyFlag = false;
                if (m_ResetInApplyFlag)
                {
                    m_ResetInApplyFlag = false;
                    return;
                }
            }
        }

        public void Reset()
        {
            Reset(m_PeriodToDisallow);
        }

        public void Reset(TimeSpan periodToBlock)
        {
            m_HasSucceeded = false;
            m_LastSuccess = DateTime.MinValue;
            m_PeriodToDisallow = periodToBlock;
            m_ResetInApplyFlag = m_InApplyFlag;
        }
    }
}
