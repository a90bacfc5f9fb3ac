/*
 * Maps command bytes to dialog classes and builds dialog objects from received packets. When the
 * class loads, reflection collects dialog classes whose names end in Request or Response,
 * optionally followed by _Major_Minor, and groups them under a key made from command and
 * direction. The version-matching type is chosen from each group. ParseSoltedorDialog reads the
 * command from the first packet byte, instantiates the matching class and fills it from the bytes
 * after the header.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using SOLTEDOR.Communication.Exceptions;
using SOLTEDOR.Dialogs;
using SOLTEDOR.Dialogs.Packet;
using SOLTEDOR.Enums.Firmware;
using SOLTEDOR.HelpFunctions.Tools;
using SOLTEDOR.HelpFunctions.Tools.Binary;
using NLog;

namespace SOLTEDOR.Communication.Dialoge
{
	public static class SoltedorDialogFactory
	{
		/// <summary>
		/// Added to request keys so that a request and a response with the same command byte get
		/// distinct keys.
		/// </summary>
		private const int RequestDialogKeyValue = 0x100;

		private static readonly Logger logger = LogManager.GetCurrentClassLogger();

		/// <summary>
		/// When set, unknown commands fall back to the definitions for command 0, and parsed
		/// command-0 dialogs take their header bytes from the packet.
		/// </summary>
		public static bool RawDialogParsingEnabled = false;

		/// <summary>
		/// Example: FooResponse_2_6 gives Type Response and version 2.6; FooRequest gives Type
		/// Request with no version, which is read as 0.0.
		/// </summary>
		private static Regex _DialogTypesRegex = new Regex(@"(\w+)(?<Type>Response|Request)(_(?<Major>\d+)_(?<Minor>\d+))?$"
														   , RegexOptions.Compiled | RegexOptions.Singleline
														   | RegexOptions.CultureInvariant);

		/// <summary>
		/// Built in the static initializer, so a duplicate or unconstructable dialog class makes
		/// the first use of this class fail with TypeInitializationException.
		/// </summary>
		private static readonly IDictionary<int, DialogTypeDefinitionCollection> SoltedorDialogTypen =
			CreateSoltedorDialogTypeDictionaryByReflection();

		public static SoltedorDialog GetSoltedorDialogObject(byte command, VersionMajorMinor deviceVersion, bool isResponse = false)
		{
			return GetSoltedorDialogObject(GetDialogType(command, deviceVersion, isResponse));
		}

		public static SoltedorDialog GetSoltedorDialogObject(Type typ)
		{
			// Needs a public parameterless constructor; a type that is not a SoltedorDialog yields
			// null through the as cast.
			return Activator.CreateInstance(typ) as SoltedorDialog;
		}

		/// <summary>
		/// Only concrete subclasses of SoltedorDialog in its own assembly whose names match the
		/// pattern are registered; each one is instantiated once to read its Command.
		/// </summary>
		public static IDictionary<int, DialogTypeDefinitionCollection> CreateSoltedorDialogTypeDictionaryByReflection()
		{
			var dialogTyp = typeof(SoltedorDialog);

			var soltedorDialogTypen = from t
								 in dialogTyp.Assembly.GetTypes()
								 where t.IsClass && (!t.IsAbstract) && t.IsSubclassOf(dialogTyp)
								 select t;

			IDictionary<int, DialogTypeDefinitionCollection> dict = new Dictionary<int, DialogTypeDefinitionCollection>();

			foreach (var typ in soltedorDialogTypen)
			{
				var match = _DialogTypesRegex.Match(typ.Name);

				if (match.Success)
				{
					var typeDefinition = CreateTypeDefinitionFromRegExMatch(match, typ);
					AddTypeDefinitionToDictionary(dict, typeDefinition);
				}
			}

			return dict;
		}

		public static IEnumerable<SoltedorDialogTypeDefinition> GetAllDialogDefinitions()
		{
			foreach (var dialogDefinitions in SoltedorDialogTypen.Values)
			{
				foreach (var dialogTypeDefinition in dialogDefinitions)
				{
					yield return dialogTypeDefinition;
				}
			}
		}

		public static SoltedorDialog ParseSoltedorDialog(SoltedorPacket packet, bool isResponse, VersionMajorMinor version)
		{
			var fullData = packet.Data;

			// Byte 0 is the command and byte 1 the length, and the payload starts at index 2, so a
			// packet shorter than two bytes fails here.
			var head0 = fullData[0];

			var head1 = fullData[1];

			var dialog = GetSoltedorDialogObject(head0, version, isResponse);

			dialog.FillFromByteData(fullData.SliceArrayToEnd(2));

			// Only dialogs whose Command is still 0 after filling receive the packet's header
			// bytes.
			if (RawDialogParsingEnabled && dialog.Command == 0)
			{
				dialog.Command = head0;

				dialog.Len = head1;
			}

			return dialog;
		}

		private static SoltedorDialogTypeDefinition CreateTypeDefinitionFromRegExMatch(Match match, Type type)
		{
			var ver = CreateVersionFromRegEx(match);

			// Each registered class is instantiated once here, only to read its Command.
			var dialog = CreateSoltedorDialogFromType(type);

			var typ = match.Groups["Type"].Value;

			var typeDefinition = new SoltedorDialogTypeDefinition
			                     	{
			                     		Command = dialog.Command,
			                     		Typ = type,
			                     		IsResponse = typ == "Response",
			                     		SinceVersion = ver
			                     	};

			return typeDefinition;
		}

		private static SoltedorDialog CreateSoltedorDialogFromType(Type type)
		{
			var dialog = Activator.CreateInstance(type) as SoltedorDialog;

			if (dialog == null)
			{
				var exceptionMsg = string.Format("Typ {0} konnte nicht erstellt werden.", type.FullName);

				logger.Error(exceptionMsg);

				throw new SOLTEDORDialogLoadByReflectionException(exceptionMsg);
			}

			return dialog;
		}

		private static VersionMajorMinor CreateVersionFromRegEx(Match match)
		{
			var ver = new VersionMajorMinor(0, 0);

			int major, minor;

			// Both groups must parse; otherwise the definition gets SinceVersion 0.0.
			if (int.TryParse(match.Groups["Major"].Value, out major) &&
				int.TryParse(match.Groups["Minor"].Value, out minor))
			{
				ver = new VersionMajorMinor(major, minor);
			}

			return ver;
		}

		public static Type GetDialogType(byte command, VersionMajorMinor version, bool isResponse)
		{
			return GetDialogTypeDefinition(command, version, isResponse).Typ;
		}

		private static SoltedorDialogTypeDefinition GetDialogTypeDefinition(byte command, VersionMajorMinor version,
		                                                               bool isResponse)
		{
			var commandKey = CreateDialogFromCommandKey(command, isResponse);

			// Without raw parsing, an unknown key throws instead of falling back.
			if (!SoltedorDialogTypen.ContainsKey(commandKey))
			{
				if (RawDialogParsingEnabled)
				{
					commandKey = CreateDialogFromCommandKey(0, isResponse);
				}
				else
				{
					throw new SOLTEDORDialogNotDefinedException(command, isResponse, commandKey);
				}
			}

			var possibleTypes = SoltedorDialogTypen[commandKey];

			// The collection decides which definition applies to the device version.
			var result = possibleTypes.GetDialogTypeDefinitionForVersion(version);

			if (result != null)
			{
				return result;
			}

			return null;
		}

		private static void AddTypeDefinitionToDictionary(IDictionary<int, DialogTypeDefinitionCollection> dictionary,
		                                                  SoltedorDialogTypeDefinition typeDefinition)
		{
			var key = CreateDialogFromCommandKey(typeDefinition.Command, typeDefinition.IsResponse);

			if (!dictionary.ContainsKey(key))
			{
				var coll = new DialogTypeDefinitionCollection();

				coll.Add(typeDefinition);

				dictionary.Add(key, coll);
			}
			else
			{
				var coll = dictionary[key];

				// An equal definition under the same key is logged and aborts the whole reflection
				// scan with an exception.
				if (!coll.Contains(typeDefinition))
				{
					coll.Add(typeDefinition);
				}
				else
				{
					logger.Error("Doppelten Eintrag für Dialog {0} übersprungen.", typeDefinition.Typ.Name);

					throw new SOLTEDORDialogLoadByReflectionException(string.Format("Doppelter Typ {0} Kommando: {1}", typeDefinition.Typ.FullName, key));
				}
			}
		}

		private static int CreateDialogFromCommandKey(byte command, bool isResponse)
		{
			// Example: command 0x12 as a response gives key 0x12 (18), and as a request gives
			// 0x112 (274).
			var key = (int)command;

			if (!isResponse)
			{
				key += RequestDialogKeyValue;
			}

			return key;
		}
	}
}
