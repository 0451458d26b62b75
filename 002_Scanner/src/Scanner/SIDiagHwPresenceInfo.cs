namespace Scanner
{
	/// <summary>
	///		pass array of these structs to SIDiagStart.
	///	</summary>
	public class SIDiagHwPresenceInfo : SIDiagInfo
	{
		/// <summary>
		/// Filled in by the driver. Callers only read it.
		/// </summary>
		public SIDiagResult	result;		// write only for the driver. see SIDiagResult's definitions.
	}
}
