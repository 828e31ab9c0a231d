namespace GALVEFEN.AEClocks
{
    /// <summary>
    /// Adds a typed parameter object to a task. T needs a parameterless constructor so a default
    /// parameter set always exists after construction.
    /// </summary>
    public class ClockArgTaskBase<T> : ClockTaskBase where T : new()
    {
        public T m_taskParams;
        /// <summary>
        /// Constructor for clock task object with task parameters. 
        /// </summary>
        public ClockArgTaskBase() : base()
        {
            m_taskParams = new T();
        }
        /// <summary>
        /// Property to get and set task parameters
        /// </summary>
        public T TaskParms
        {
            get
            {
                return m_taskParams;
            }
            set
            {
                m_taskParams = value;
            }
        }

        public T SetTaskParams(T p)
        {
            // The previous parameters are returned so the caller can restore them.
            T oldParam = m_taskParams;

            m_taskParams = p;

            return oldParam;
        }
    }

} // end namespace GALVEFEN.AEClocks
