namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A part plugged into the client. Setting Client binds it: the component then hooks the
	/// client's events.
	/// </summary>
	public interface IComponent
	{
		ComponentResources Resources { get; }

		IClient Client { get; set; }
	}
}
