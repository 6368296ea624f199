/*
 * Wraps an ActiveX control in an AxHost that is created from the class id
 * "cec31b43-adae-4596-a5f5-45b1fed78e13". AxHost calls AttachInterfaces, which stores the
 * control's _DVectVis interface in ocx. AxHost then calls CreateSink, which connects an
 * AxVectVisEventMulticaster to the control's _DVectVisEvents connection point, and DetachSink
 * later disconnects it. The multicaster reports the control's events through the internal Raise
 * methods, and these invoke the OnPunto, OnDimensioni and OnnomeFile subscribers with event
 * objects that hold the values in public fields. Every public method forwards to ocx and throws
 * InvalidActiveXStateException while ocx is null.
 */
namespace AxVECTVISLib {
    
    
    /// <summary>
    /// Hosts the VectVis viewer control on a form: forwards its methods to the control and raises
    /// its events as OnPunto, OnDimensioni and OnnomeFile, through AxVectVisEventMulticaster.
    /// </summary>
    [System.Windows.Forms.AxHost.ClsidAttribute("{cec31b43-adae-4596-a5f5-45b1fed78e13}")]
    [System.ComponentModel.DesignTimeVisibleAttribute(true)]
    public class AxVectVis : System.Windows.Forms.AxHost {
        
        /// <summary>
        /// Only AttachInterfaces sets this. It stays null until the control exists, or when the
        /// cast fails, and every forwarding method checks it before use.
        /// </summary>
        private VECTVISLib._DVectVis ocx;
        
        /// <summary>
        /// The sink object that the cookie advises on the control. Its calls come back into the
        /// Raise methods below.
        /// </summary>
        private AxVectVisEventMulticaster eventMulticaster;
        
        /// <summary>
        /// Created in CreateSink. DetachSink disconnects through it.
        /// </summary>
        private System.Windows.Forms.AxHost.ConnectionPointCookie cookie;
        
        /// <summary>
        /// Passes the same class id as ClsidAttribute. Constructing the wrapper alone does not set
        /// ocx, as the second test in AxVectVisTests relies on.
        /// </summary>
        public AxVectVis() : 
                base("cec31b43-adae-4596-a5f5-45b1fed78e13") {
        }
        
        /// <summary>
        /// Raised only through RaiseOnPunto. The sender is whatever the multicaster passes, which
        /// the tests expect to be this wrapper.
        /// </summary>
        public event _DVectVisEvents_PuntoEventHandler OnPunto;
        
        public event _DVectVisEvents_DimensioniEventHandler OnDimensioni;
        
        public event _DVectVisEvents_nomeFileEventHandler OnnomeFile;
        
        public virtual int GetNumeroTipi() {
            // Each forwarding method below has this shape: it throws with its own name and
            // MethodInvoke when ocx is null, and otherwise passes its arguments to the control and
            // returns the control's result unchanged.
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetNumeroTipi", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetNumeroTipi();
        }
        
        public virtual string GetNomeTipo(int iIndice) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetNomeTipo", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetNomeTipo(iIndice);
        }
        
        public virtual int CaricaFile(string nomeFiile) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CaricaFile", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.CaricaFile(nomeFiile);
        }
        
        public virtual int InterpretaTipo(int iIndice, double fPasX) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("InterpretaTipo", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.InterpretaTipo(iIndice, fPasX);
        }
        
        public virtual int SalvaVecchioStile(string filePath) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SalvaVecchioStile", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.SalvaVecchioStile(filePath);
        }
        
        public virtual int GetNumeroPassiTipo(int index) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("GetNumeroPassiTipo", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.GetNumeroPassiTipo(index);
        }
        
        public virtual void AbilitaZoom(int modo) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("AbilitaZoom", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.AbilitaZoom(modo);
        }
        
        public virtual void Percentuale(int iPercento) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("Percentuale", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.Percentuale(iPercento);
        }
        
        public virtual void SettaFileTagliato(short iMood) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("SettaFileTagliato", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            this.ocx.SettaFileTagliato(iMood);
        }
        
        public virtual int CaricaFileEx(string nomeFile, double scalx, double scaly) {
            if ((this.ocx == null)) {
                throw new System.Windows.Forms.AxHost.InvalidActiveXStateException("CaricaFileEx", System.Windows.Forms.AxHost.ActiveXInvokeKind.MethodInvoke);
            }
            return this.ocx.CaricaFileEx(nomeFile, scalx, scaly);
        }
        
        /// <summary>
        /// The cookie is built on ocx, so this depends on AttachInterfaces having run first. Any
        /// failure is swallowed, which leaves the wrapper with no connected sink, so the control's
        /// events never reach the handlers.
        /// </summary>
        protected override void CreateSink() {
            try {
                this.eventMulticaster = new AxVectVisEventMulticaster(this);
                this.cookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(this.ocx, this.eventMulticaster, typeof(VECTVISLib._DVectVisEvents));
            }
            catch (System.Exception) {
            }
        }
        
        /// <summary>
        /// Every exception is swallowed, including the one when CreateSink never set cookie, so
        /// detaching does not throw.
        /// </summary>
        protected override void DetachSink() {
            try {
                this.cookie.Disconnect();
            }
            catch (System.Exception) {
            }
        }
        
        /// <summary>
        /// A failed GetOcx or a failed cast is swallowed and leaves ocx null. From then on, each
        /// method call throws InvalidActiveXStateException.
        /// </summary>
        protected override void AttachInterfaces() {
            try {
                this.ocx = ((VECTVISLib._DVectVis)(this.GetOcx()));
            }
            catch (System.Exception) {
            }
        }
        
        /// <summary>
        /// With no subscribers, the event is dropped. The sender is forwarded as given, not
        /// replaced by this.
        /// </summary>
        internal void RaiseOnPunto(object sender, _DVectVisEvents_PuntoEvent e) {
            if ((this.OnPunto != null)) {
                this.OnPunto(sender, e);
            }
        }
        
        internal void RaiseOnDimensioni(object sender, _DVectVisEvents_DimensioniEvent e) {
            if ((this.OnDimensioni != null)) {
                this.OnDimensioni(sender, e);
            }
        }
        
        internal void RaiseOnnomeFile(object sender, _DVectVisEvents_nomeFileEvent e) {
            if ((this.OnnomeFile != null)) {
                this.OnnomeFile(sender, e);
            }
        }
    }
    
    public delegate void _DVectVisEvents_PuntoEventHandler(object sender, _DVectVisEvents_PuntoEvent e);
    
    /// <summary>
    /// Carries the two doubles of a Punto event. For example, Punto(1.5, -2) reaches handlers as
    /// x=1.5 and y=-2.
    /// </summary>
    public class _DVectVisEvents_PuntoEvent {
        
        public double x;
        
        public double y;
        
        public _DVectVisEvents_PuntoEvent(double x, double y) {
            this.x = x;
            this.y = y;
        }
    }
    
    public delegate void _DVectVisEvents_DimensioniEventHandler(object sender, _DVectVisEvents_DimensioniEvent e);
    
    /// <summary>
    /// Carries the two doubles of a Dimensioni event. For example, Dimensioni(640, 480) gives
    /// dimx=640 and dimy=480.
    /// </summary>
    public class _DVectVisEvents_DimensioniEvent {
        
        public double dimx;
        
        public double dimy;
        
        public _DVectVisEvents_DimensioniEvent(double dimx, double dimy) {
            this.dimx = dimx;
            this.dimy = dimy;
        }
    }
    
    public delegate void _DVectVisEvents_nomeFileEventHandler(object sender, _DVectVisEvents_nomeFileEvent e);
    
    /// <summary>
    /// Carries the single string of a nomeFile event, passed through without any check.
    /// </summary>
    public class _DVectVisEvents_nomeFileEvent {
        
        public string nome;
        
        public _DVectVisEvents_nomeFileEvent(string nome) {
            this.nome = nome;
        }
    }
}
