using System;

namespace Quaratia.Ubiquity.Component
{
	/// <summary>
	/// A component without a window of its own, such as a set of menus.
	/// </summary>
	public class ComponentBase : IComponent
	{
		private ComponentResources _Resources = new ComponentResources();
		private IClient _Client;

		public ComponentResources Resources
		{
			get
			{
				return _Resources;
			}
		}

		public IClient Client
		{
			get
			{
				return _Client;
			}
			set
			{
				_Client = value;
				OnClientBound(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Called once the component is bound to its client.
		/// </summary>
		protected virtual void OnClientBound(EventArgs e)
		{
		}
	}
}
