namespace Garvavia.Policies
{
    public class DoOnlyCount
    {
        public delegate void EmptyToEmptyDelegate();

        int m_CurrentCount = 0; // caller should not be able to fool this
        int m_MaxCount = 1; // caller should not be able to edit this while running

        bool m_InApplyFlag = false;
        bool m_ResetInApplyFlag;

        public DoOnlyCount(int MaxCount = 1)
        {
            Reset(MaxCount);
        }

        public void Apply(EmptyToEmptyDelegate toRun)
        {
            if (PastCount)
                return;

            // The flag lets Reset tell that it is being called from inside toRun.
            m_InApplyFlag = true;
            toRun();
            m_InApplyFlag = false;
            // A reset made during toRun means this run is not counted, so the new limit starts
            // from zero.
            if (m_ResetInApplyFlag)
            {
                m_ResetInApplyFlag = false;
                return;
            }
            // in case of reset, don't do anything

            m_CurrentCount++;
        }

        /// <summary>
        /// A MaxCount of zero or less blocks every run, and 3 allows three.
        /// </summary>
        public void Reset(int MaxCount = 1)
        {
            m_MaxCount = MaxCount;
            m_CurrentCount = 0;
            m_ResetInApplyFlag = m_InApplyFlag;
        }

        public bool PastCount
        {
            get
            {
                return (m_CurrentCount >= m_MaxCount);
            }
        }
    }
}
