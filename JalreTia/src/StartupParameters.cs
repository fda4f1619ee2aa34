using System;

namespace JalreTia
{
	/// <summary>
	/// Provides common startup parameters for windows forms application.
	/// </summary>
	public class StartupParameters
	{
		/// <summary>
		/// Constructs new instance of <see cref="StartupParameters"/>.
		/// </summary>
		/// <param name="args">Command line arguments.</param>
		public StartupParameters(string[] args)
		{
			LoadDefaults();
			ParseParameters(args);
		}
		/// <summary>
		/// Loads the default values for provided parameters.
		/// </summary>
		public virtual void LoadDefaults()
		{
			ServerName = "NoServer";
			StartDate = "2000-01-01";
			EndDate = DateTime.Now.ToString("yyyy-MM-dd");
		}
		/// <summary>
		/// Gets the client/server name.
		/// </summary>
		public string ServerName { get; private set; }
		/// <summary>
		/// Gets the start date parameter.
		/// </summary>
		public string StartDate { get; private set; }
		/// <summary>
		/// Gets the end date parameter.
		/// </summary>
		public string EndDate { get; private set; }
		/// <summary>
		/// Parses the command line arguments and provides that values.
		/// </summary>
		/// <param name="args">Command line parameters.</param>
		protected virtual void ParseParameters(string[] args)
		{
			for (int i = 0; i < args.Length; i++)
			{
				string arg = args[i];
				if (!string.IsNullOrEmpty(arg))
				{
					if (arg.StartsWith("-"))
					{
						string[] ss = arg.Split(new char[] { ':' }, 2);
						if (ss.Length == 1)
						{
							ParseBooleanParameter(ss[0].Substring(1));
						}
						else
						{
							ParseStringParameter(ss[0].Substring(1), ss[1].Trim());
						}
					}
				}
			}
		}
		/// <summary>
		/// Parses the boolean parameter.
		/// </summary>
		/// <param name="parameter">Boolean paramters.</param>
		protected virtual void ParseBooleanParameter(string parameter)
		{
			if (string.IsNullOrEmpty(parameter))
			{
				throw new ArgumentNullException("parameter");
			}
		}
		/// <summary>
		/// Parses the string parameter.
		/// </summary>
		/// <param name="parameter">String parameter.</param>
		/// <param name="value">Parameter's value.</param>
		protected virtual void ParseStringParameter(string parameter, string value)
		{
			if (string.IsNullOrEmpty(parameter))
			{
				throw new ArgumentNullException("parameter");
			}
			switch (parameter.ToLower())
			{
				case "servername":
					this.ServerName = value;
					break;
				case "startdate":
					this.StartDate = value;
					break;
                case "enddate":
                    this.EndDate = value;
                    break;
			}
		}
	}
}
