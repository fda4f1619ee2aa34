// The event types of the generated client's asynchronous members (cut from the generated code),
// written as wsdl.exe writes them: one handler delegate and one event-args class per operation.
namespace WayBill {

    /// <summary>
    /// Handler signature for the completion notice of what_is_my_ip. The args carry the outcome,
    /// and their typed properties return a value only when Error is null and Cancelled is false;
    /// otherwise they throw.
    /// </summary>
    public delegate void what_is_my_ipCompletedEventHandler(object sender, what_is_my_ipCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class what_is_my_ipCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// Raw outcome values, one slot per returned value. Each typed property below reads a fixed
        /// index, so the order of this array decides which value each property sees.
        /// </summary>
        private object[] results;
        /// <summary>
        /// Error, cancellation flag and user state go to AsyncCompletedEventArgs, which exposes
        /// them as Error, Cancelled and UserState. The array reference is kept as passed, not
        /// copied. The constructor is internal, so only code in this assembly can build these args.
        /// </summary>
        internal what_is_my_ipCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        public string Result {
            get {
                // AsyncCompletedEventArgs throws TargetInvocationException, with Error as its
                // inner exception, when Error is set, and throws InvalidOperationException when
                // Cancelled is true. Either way the array is never read, so a failed or cancelled
                // call cannot yield a value here.
                this.RaiseExceptionIfNecessary();
                // A reference cast: a null slot gives null, while a non-string object throws
                // InvalidCastException. A null array throws NullReferenceException and an empty
                // one throws IndexOutOfRangeException before the cast runs.
                return ((string)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for create_service_user, whose args expose a single bool read from
    /// slot 0.
    /// </summary>
    public delegate void create_service_userCompletedEventHandler(object sender, create_service_userCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class create_service_userCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// Outcome values for create_service_user; only slot 0 is read.
        /// </summary>
        private object[] results;
        internal create_service_userCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// The bool is read by unboxing slot 0. A boxed true gives true, but a null slot throws
        /// NullReferenceException. A boxed value of any other type, even an int 1, throws
        /// InvalidCastException, because unboxing needs the exact type.
        /// </summary>
        public bool Result {
            get {
                // The failure check runs on every read, so each access after a failed call throws
                // again rather than falling back to false.
                this.RaiseExceptionIfNecessary();
                return ((bool)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for update_service_user; its args have the same shape as
    /// create_service_user's, a single bool in slot 0.
    /// </summary>
    public delegate void update_service_userCompletedEventHandler(object sender, update_service_userCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class update_service_userCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal update_service_userCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// A returned false is a real value and differs from a failed call, which throws from the
        /// getter instead of producing false.
        /// </summary>
        public bool Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((bool)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_service_users, whose result is an XmlNode that callers
    /// navigate themselves.
    /// </summary>
    public delegate void get_service_usersCompletedEventHandler(object sender, get_service_usersCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_service_usersCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// Outcome values; slot 0 holds the XmlNode.
        /// </summary>
        private object[] results;
        internal get_service_usersCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// The cast returns the same XmlNode instance held in slot 0, not a copy, so a handler that
        /// edits the node changes what later reads of Result see.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for chek_service_user, whose args carry three values: a bool and two
    /// ints.
    /// </summary>
    public delegate void chek_service_userCompletedEventHandler(object sender, chek_service_userCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class chek_service_userCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// Three slots are read: 0 for Result, 1 for un_id and 2 for s_user_id. An array shorter
        /// than three lets Result work while the later getters throw IndexOutOfRangeException.
        /// </summary>
        private object[] results;
        internal chek_service_userCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// For an array { true, 15, 3 }, Result is true, un_id is 15 and s_user_id is 3.
        /// </summary>
        public bool Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((bool)(this.results[0]));
            }
        }
        /// <summary>
        /// Each getter repeats the failure check on its own, so un_id throws after a failed call
        /// just as Result does. The unbox needs a boxed int; a boxed long or short throws
        /// InvalidCastException.
        /// </summary>
        public int un_id {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[1]));
            }
        }
        /// <summary>
        /// Reads the third slot, index 2, under the same check and the same exact-int unboxing
        /// rule.
        /// </summary>
        public int s_user_id {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[2]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_akciz_codes, carrying one XmlNode.
    /// </summary>
    public delegate void get_akciz_codesCompletedEventHandler(object sender, get_akciz_codesCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_akciz_codesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_akciz_codesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// XmlNode is a base class, so any derived node, such as an XmlElement or an XmlDocument,
        /// passes this cast. A null slot returns null without error.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill_types, carrying one XmlNode.
    /// </summary>
    public delegate void get_waybill_typesCompletedEventHandler(object sender, get_waybill_typesCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybill_typesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybill_typesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Reading Result inside a handler without first testing e.Error lets the
        /// TargetInvocationException escape from the handler itself.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill_units, carrying one XmlNode.
    /// </summary>
    public delegate void get_waybill_unitsCompletedEventHandler(object sender, get_waybill_unitsCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybill_unitsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybill_unitsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Same slot-0 XmlNode read as the other list-style operations; a null node is passed
        /// through as null.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_trans_types, carrying one XmlNode.
    /// </summary>
    public delegate void get_trans_typesCompletedEventHandler(object sender, get_trans_typesCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_trans_typesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_trans_typesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Returns the stored node reference; callers that need to change it without affecting
        /// other readers must clone it first.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for save_waybill, whose outcome comes back as an XmlNode rather than
    /// a scalar.
    /// </summary>
    public delegate void save_waybillCompletedEventHandler(object sender, save_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class save_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal save_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// A single XmlNode from slot 0, guarded by the failure check; anything other than an
        /// XmlNode or null in that slot throws InvalidCastException.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill, carrying one XmlNode.
    /// </summary>
    public delegate void get_waybillCompletedEventHandler(object sender, get_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Slot 0 is returned as an XmlNode after the failure check; a cancelled call throws
        /// InvalidOperationException here instead of returning null.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill_by_number, carrying one XmlNode.
    /// </summary>
    public delegate void get_waybill_by_numberCompletedEventHandler(object sender, get_waybill_by_numberCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybill_by_numberCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybill_by_numberCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Same guarded XmlNode read; the node is shared, not copied.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybills, carrying one XmlNode.
    /// </summary>
    public delegate void get_waybillsCompletedEventHandler(object sender, get_waybillsCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybillsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybillsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// An XmlNode from slot 0; a null result and a failed call differ, since only the failed
        /// call throws.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_buyer_waybills, carrying one XmlNode.
    /// </summary>
    public delegate void get_buyer_waybillsCompletedEventHandler(object sender, get_buyer_waybillsCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_buyer_waybillsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_buyer_waybillsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Same guarded XmlNode read from slot 0.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for send_waybill, whose result is a string.
    /// </summary>
    public delegate void send_waybillCompletedEventHandler(object sender, send_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class send_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal send_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// A string from slot 0. A null slot gives null, so callers must tell null apart from an
        /// empty string themselves.
        /// </summary>
        public string Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for send_waybil_vd; its args have the same shape as send_waybill's.
    /// </summary>
    public delegate void send_waybil_vdCompletedEventHandler(object sender, send_waybil_vdCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class send_waybil_vdCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal send_waybil_vdCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Same guarded string read from slot 0.
        /// </summary>
        public string Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for close_waybill, whose result is an int.
    /// </summary>
    public delegate void close_waybillCompletedEventHandler(object sender, close_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class close_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal close_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Unboxing slot 0 to int needs a boxed int exactly. A null slot throws
        /// NullReferenceException rather than giving 0, so a zero here always came from the stored
        /// value.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for close_waybill_vd, the same int-result shape as close_waybill.
    /// </summary>
    public delegate void close_waybill_vdCompletedEventHandler(object sender, close_waybill_vdCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class close_waybill_vdCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal close_waybill_vdCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for ref_waybill, carrying one int.
    /// </summary>
    public delegate void ref_waybillCompletedEventHandler(object sender, ref_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class ref_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal ref_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int; a negative stored value comes through unchanged.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for ref_waybill_vd, carrying one int.
    /// </summary>
    public delegate void ref_waybill_vdCompletedEventHandler(object sender, ref_waybill_vdCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class ref_waybill_vdCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal ref_waybill_vdCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Same int read as ref_waybill.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for del_waybill, carrying one int.
    /// </summary>
    public delegate void del_waybillCompletedEventHandler(object sender, del_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class del_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal del_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for confirm_waybill, carrying one bool.
    /// </summary>
    public delegate void confirm_waybillCompletedEventHandler(object sender, confirm_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class confirm_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal confirm_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Unboxes slot 0 to bool; this throws on null or on any non-bool value.
        /// </summary>
        public bool Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((bool)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for save_invoice, whose args carry two ints: Result and out_inv_id.
    /// </summary>
    public delegate void save_invoiceCompletedEventHandler(object sender, save_invoiceCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class save_invoiceCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        /// <summary>
        /// Slot 0 feeds Result and slot 1 feeds out_inv_id; both must hold boxed ints.
        /// </summary>
        private object[] results;
        internal save_invoiceCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// For an array { 1, 250 }, Result is 1 and out_inv_id is 250; each read runs the failure
        /// check first.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
        /// <summary>
        /// Reads slot 1, so a one-element array makes this getter throw IndexOutOfRangeException
        /// while Result still works.
        /// </summary>
        public int out_inv_id {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[1]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for save_waybill_tamplate, carrying one int.
    /// </summary>
    public delegate void save_waybill_tamplateCompletedEventHandler(object sender, save_waybill_tamplateCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class save_waybill_tamplateCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal save_waybill_tamplateCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill_tamplates, whose args pair an int Result with an
    /// XmlNode in waybill_tamplates.
    /// </summary>
    public delegate void get_waybill_tamplatesCompletedEventHandler(object sender, get_waybill_tamplatesCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybill_tamplatesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybill_tamplatesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Slot 0 is the int and slot 1 the node. Reading Result alone never touches slot 1.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
        /// <summary>
        /// Reads slot 1 as an XmlNode; a null slot gives null, while a missing slot throws
        /// IndexOutOfRangeException.
        /// </summary>
        public System.Xml.XmlNode waybill_tamplates {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[1]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill_tamplate, with the same int-plus-node shape as
    /// get_waybill_tamplates.
    /// </summary>
    public delegate void get_waybill_tamplateCompletedEventHandler(object sender, get_waybill_tamplateCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybill_tamplateCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybill_tamplateCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// The int from slot 0, behind the failure check.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
        /// <summary>
        /// The node from slot 1, shared by reference with every other reader of these args.
        /// </summary>
        public System.Xml.XmlNode waybill_tamplate {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[1]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for delete_waybill_tamplate, carrying one int.
    /// </summary>
    public delegate void delete_waybill_tamplateCompletedEventHandler(object sender, delete_waybill_tamplateCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class delete_waybill_tamplateCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal delete_waybill_tamplateCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for save_bar_code, carrying one int.
    /// </summary>
    public delegate void save_bar_codeCompletedEventHandler(object sender, save_bar_codeCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class save_bar_codeCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal save_bar_codeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for delete_bar_code, carrying one int.
    /// </summary>
    public delegate void delete_bar_codeCompletedEventHandler(object sender, delete_bar_codeCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class delete_bar_codeCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal delete_bar_codeCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_bar_codes: an int in slot 0 and an XmlNode in slot 1.
    /// </summary>
    public delegate void get_bar_codesCompletedEventHandler(object sender, get_bar_codesCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_bar_codesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_bar_codesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// The int from slot 0.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
        /// <summary>
        /// The node from slot 1; after a failed call this throws like Result rather than returning
        /// null.
        /// </summary>
        public System.Xml.XmlNode bar_codes {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[1]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for save_car_numbers, carrying one int.
    /// </summary>
    public delegate void save_car_numbersCompletedEventHandler(object sender, save_car_numbersCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class save_car_numbersCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal save_car_numbersCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for delete_car_numbers, carrying one int.
    /// </summary>
    public delegate void delete_car_numbersCompletedEventHandler(object sender, delete_car_numbersCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class delete_car_numbersCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal delete_car_numbersCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_car_numbers: an int in slot 0 and an XmlNode in slot 1.
    /// </summary>
    public delegate void get_car_numbersCompletedEventHandler(object sender, get_car_numbersCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_car_numbersCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_car_numbersCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// The int from slot 0.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
        /// <summary>
        /// The node from slot 1, read under its own failure check.
        /// </summary>
        public System.Xml.XmlNode car_numbers {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[1]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_name_from_tin, carrying one string.
    /// </summary>
    public delegate void get_name_from_tinCompletedEventHandler(object sender, get_name_from_tinCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_name_from_tinCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_name_from_tinCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// A string from slot 0; null passes through and any other type throws
        /// InvalidCastException.
        /// </summary>
        public string Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_error_codes, carrying one XmlNode.
    /// </summary>
    public delegate void get_error_codesCompletedEventHandler(object sender, get_error_codesCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_error_codesCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_error_codesCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded XmlNode read from slot 0.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_tin_from_un_id, whose args carry two strings: Result and
    /// name.
    /// </summary>
    public delegate void get_tin_from_un_idCompletedEventHandler(object sender, get_tin_from_un_idCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_tin_from_un_idCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_tin_from_un_idCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// For an array { "a", "b" }, Result is "a" and name is "b".
        /// </summary>
        public string Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[0]));
            }
        }
        /// <summary>
        /// Reads slot 1; each slot may be null on its own.
        /// </summary>
        public string name {
            get {
                this.RaiseExceptionIfNecessary();
                return ((string)(this.results[1]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_payer_type_from_un_id, carrying one int.
    /// </summary>
    public delegate void get_payer_type_from_un_idCompletedEventHandler(object sender, get_payer_type_from_un_idCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_payer_type_from_un_idCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_payer_type_from_un_idCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded unbox of slot 0 to int.
        /// </summary>
        public int Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((int)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for is_vat_payer, carrying one bool.
    /// </summary>
    public delegate void is_vat_payerCompletedEventHandler(object sender, is_vat_payerCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class is_vat_payerCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal is_vat_payerCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        public bool Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((bool)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_adjusted_waybills, carrying one XmlNode.
    /// </summary>
    public delegate void get_adjusted_waybillsCompletedEventHandler(object sender, get_adjusted_waybillsCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_adjusted_waybillsCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_adjusted_waybillsCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded XmlNode read from slot 0.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_adjusted_waybill, carrying one XmlNode.
    /// </summary>
    public delegate void get_adjusted_waybillCompletedEventHandler(object sender, get_adjusted_waybillCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_adjusted_waybillCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_adjusted_waybillCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded XmlNode read from slot 0.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_print_pdf, whose result is a byte array.
    /// </summary>
    public delegate void get_print_pdfCompletedEventHandler(object sender, get_print_pdfCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_print_pdfCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_print_pdfCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Returns the same byte array stored in slot 0, not a copy, so writing into it changes
        /// what later reads of Result return. A null slot gives null.
        /// </summary>
        public byte[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((byte[])(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_waybill_goods_list, carrying one XmlNode.
    /// </summary>
    public delegate void get_waybill_goods_listCompletedEventHandler(object sender, get_waybill_goods_listCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_waybill_goods_listCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_waybill_goods_listCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded XmlNode read from slot 0.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

    /// <summary>
    /// Completion handler type for get_buyer_waybilll_goods_list, carrying one XmlNode.
    /// </summary>
    public delegate void get_buyer_waybilll_goods_listCompletedEventHandler(object sender, get_buyer_waybilll_goods_listCompletedEventArgs e);

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class get_buyer_waybilll_goods_listCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        internal get_buyer_waybilll_goods_listCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState) {
            this.results = results;
        }
        /// <summary>
        /// Guarded XmlNode read from slot 0, the same as get_waybill_goods_list.
        /// </summary>
        public System.Xml.XmlNode Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((System.Xml.XmlNode)(this.results[0]));
            }
        }
    }

}
