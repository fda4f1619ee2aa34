namespace JalreTia
{
	public class m_Processor
	{
		public byte Family;
		public int ExFamily;
		public byte Model;
		public byte ExModel;
		public byte Stepping;
		/// <summary>
		/// Starts as UNKNOWN until a specific model is assigned.
		/// </summary>
		public ProcessorModel Processor = ProcessorModel.UNKNOWN;
		/// <summary>
		/// Defaults to AMD when nothing assigns another value.
		/// </summary>
		public Manufacturer Manufacturer = Manufacturer.AMD;
	}
}
