using System;

namespace Scanner
{
	/// <summary>
	///		<P> this struct is for SIDiagStart (operation = SIDIAG_READ_PERF).
	///		Only one instance of this struct will be passed in to the function. You pass in two 
	///		members. readLengthInKB and timeInMicroSec. See the definition followings. </P>
    ///		<table width="100">
    ///		 <tr>
    ///		 	<td></td>	<th>in</th>	<th>out</th>	</tr>
    ///		 <tr>
    ///		 	<th>readLengthInKB</th>	<td>set</td>	<td>(not touch)</td>	</tr>
    ///		 <tr>
    ///		 	<th>timeInMicroSec</th>	<td>0</td>	<td>set</td>	</tr>
    ///		</table>
    ///	</summary>
    public class SIDiagReadPerfInfo : SIDiagInfo
	{
		/// <summary>
		/// Input only. The driver leaves this field unchanged.
		/// </summary>
		public UInt32	readLengthInKB;		// [in] set the length of the data that is going to be read.
		/// <summary>
		/// Pass in 0. The driver fills in the elapsed time.
		/// </summary>
		public UInt32	timeInMicroSec;		// [out] the length of the time that what is set in readLengthInKB is read.
	}
}
