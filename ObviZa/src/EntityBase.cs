/*
 * Gives each entity an id, a remote ObviZaId, a state, custom data and a timestamp, and computes a
 * change code from its contents. The derived class supplies a hash string through GetHashString,
 * and the derived classes shown build that string with the params helper. GetHashCode then turns
 * the string into a Base64 MD5 digest. New instances start in the Synchronized state.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace ObviZa.SynchronizationService
{
    public abstract class EntityBase<T> : IEntity where T : class, IEntity
    {
        /// <summary>
        /// The initializer of a ThreadStatic field runs only on the thread that initializes the
        /// type. Other threads see null here until GetHashCode creates their own provider.
        /// </summary>
        [ThreadStatic]
        protected static MD5CryptoServiceProvider Md5Provider = new MD5CryptoServiceProvider();

        private static NLog.Logger log = NLog.LogManager.GetCurrentClassLogger();

        //IEntity
        private string _Id;
        private int? _ObviZaId;
        private EntityState _State;
        private string _CustomData;
        private string _Timestamp;
        
        public EntityBase()
        {
            this.State = EntityState.Synchronized;
        }

        public EntityBase(string Id) : this()
        {
            this.Id = Id;
        }

        protected abstract string GetHashString();

        /// <summary>
        /// Hides object.GetHashCode and returns a string. A 16-byte MD5 digest always encodes to 24
        /// Base64 characters, and a null or empty hash string gives an empty code instead.
        /// </summary>
        public virtual string GetHashCode()
        {
            var hashString = GetHashString();
            if (string.IsNullOrEmpty(hashString))
            {
                return string.Empty;
            }
            if (Md5Provider == null)
            {
                Md5Provider = new MD5CryptoServiceProvider();
            }
            var bytes = Encoding.Default.GetBytes(hashString);
            return Convert.ToBase64String(Md5Provider.ComputeHash(bytes));
        }

        public string Id
        {
            get { return this._Id; }
            set { this._Id = value; }
        }

        public int? ObviZaId
        {
            get
            {
                return this._ObviZaId;
            }
            set
            {
                this._ObviZaId = value;
            }
        }

        public EntityState State
        {
            get { return this._State; }
            set { this._State = value; }
        }

        public string CustomData
        {
            get { return this._CustomData; }
            set { this._CustomData = value; }
        }

        public string Timestamp
        {
            get { return this._Timestamp; }
            set { this._Timestamp = value; }
        }

        protected string GetHashString(params object[] values)
        {
            string hashSeparator = "|";
            // CustomData and Timestamp are always the last two components, so a change in either
            // one alters the hash.
            IEnumerable<object> hashComponents = values.Concat(new object[] { this.CustomData, this.Timestamp });
            return string.Join(hashSeparator, hashComponents.Select(v =>
                {
                if (v == null)
                {
                    return string.Empty;
                }
                else if (v is ImageInfo)
                {
                    return (v as ImageInfo).GetHashCode().ToString();
                }
                else if (v is ICollection)
                {
                    // Collections, including a LocalizableString because it is a dictionary,
                    // render as their elements joined by ";". A pair therefore prints as "[en,
                    // Red]", and the dictionary's ToString override is not used.
                    return string.Join(";", (v as ICollection).OfType<object>().Select(e => Convert.ToString(e)).ToArray());
                }
                else
                {
                    return v.ToString();
                }
            }).ToArray());
        }
    }
}
