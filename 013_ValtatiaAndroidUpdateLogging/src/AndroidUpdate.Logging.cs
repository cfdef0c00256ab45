/*
 * Declares a nested Styleable class inside the partial Resource class.
 */
namespace Valtatia.AndroidUpdate.Logging {
	
	
	public partial class Resource {
		
		public partial class Styleable {
			
			/// <summary>
			/// Private, so only Styleable itself can create instances.
			/// </summary>
			private Styleable() {
			}
		}
	}
}
