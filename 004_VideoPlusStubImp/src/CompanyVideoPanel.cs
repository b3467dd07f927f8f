using System;
using VideoPlusInterface;

namespace VideoPlusStubImp
{
	/// <summary>
	/// The video panel of a CompanyProvider; it keeps the provider it shows.
	/// </summary>
	public class CompanyVideoPanel : IVideoPanel
	{
		private CompanyProvider m_provider;

		public CompanyVideoPanel(CompanyProvider provider)
		{
			m_provider = provider;
		}
	}
}
