using CDO;

namespace ExchangeBackup
{
	/// <summary>
	/// Item Content class
	/// </summary>
	public enum ItemContentClass
	{
		/// <summary>
		/// Exchange item is an appointment
		/// </summary>
		Appointment,
		/// <summary>
		/// Exchange item is a message
		/// </summary>
		Message, 
		/// <summary>
		/// Exchange item is a task
		/// </summary>
		Task,
		/// <summary>
		/// Exchange item is a contact
		/// </summary>
		Contact,
		/// <summary>
		/// Exchange item is a note
		/// </summary>
		Note
	};
}
