/*
 * Gives callers one ResourceManager, built in the constructor and exposed read-only through Res.
 */
using Microsoft.VisualBasic;

namespace SolidAuditTS.Resource
{
	public class Main	{
		
		private System.Resources.ResourceManager m_MainResource;
		public System.Resources.ResourceManager Res {
			get { return m_MainResource; }
		}
		
		public Main() {
			// Resources are looked up under this base name in the assembly that contains this
			// code.
			m_MainResource = new System.Resources.ResourceManager("SolidAuditTS.Resource.MyResources", System.Reflection.Assembly.GetExecutingAssembly());
		}
		
	}
	
	
}
