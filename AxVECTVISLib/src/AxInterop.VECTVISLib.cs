/*
 * Forwards the ActiveX control's event callbacks to an AxVectVis wrapper: each method wraps its
 * arguments in an event-argument object and calls the parent's matching Raise method, passing the
 * parent as sender.
 */
namespace AxVECTVISLib {
    
    
    /// <summary>
    ///Class used to multicast events.
    ///</summary>
    [System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)]
    public class AxVectVisEventMulticaster : VECTVISLib._DVectVisEvents {
        
        private AxVectVis parent;
        
        /// <summary>
        /// The parent is stored unchecked; a null one makes the first callback throw.
        /// </summary>
        public AxVectVisEventMulticaster(AxVectVis parent) {
            this.parent = parent;
        }
        
        public virtual void Punto(double x, double y) {


            _DVectVisEvents_PuntoEvent e = new _DVectVisEvents_PuntoEvent(x, y);
            this.parent.RaiseOnPunto(this.parent, e);        }

        public virtual void Dimensioni(double dimx, double dimy) {
            

            _DVectVisEvents_DimensioniEvent e = new _DVectVisEvents_DimensioniEvent(dimx, dimy);
            this.parent.RaiseOnDimensioni(this.parent, e);        }

        /// <summary>
        /// Passes the name string through as is.
        /// </summary>
        public virtual void nomeFile(string nome) {
            
            _DVectVisEvents_nomeFileEvent e = new _DVectVisEvents_nomeFileEvent(nome);
            this.parent.RaiseOnnomeFile(this.parent, e);        }
    }
}
