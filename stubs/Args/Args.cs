// Stand-in for the command-line binding library Args (not served): the members that SyteNo's Program and its
// parameters class call, written from those callers. A model's public settable properties are bound by reflection:
// leading arguments without a switch go, in order, to the properties marked [ArgsMemberSwitch(n)]; every other
// property is a switch, "/" (or "-") with its name or any prefix of it that no other switch shares, in any case. A
// bool switch takes no value and sets true; any other takes the next argument, converted to the property's type.
// A property that is not given keeps its initial value, a positional one too. Help comes from each property's DescriptionAttribute.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Text;
using Args.Help;

namespace Args
{
    /// <summary>
    /// Marks a positional argument: n is its place among the arguments that come before the first switch.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public class ArgsMemberSwitchAttribute : Attribute
    {
        public int Ordinal { get; }

        public ArgsMemberSwitchAttribute(int ordinal)
        {
            Ordinal = ordinal;
        }
    }

    public static class Configuration
    {
        public static ModelBindingDefinition<T> Configure<T>()
        {
            return new ModelBindingDefinition<T>();
        }
    }

    public class ModelBindingDefinition<T>
    {
        public IList<PropertyInfo> Ordinals { get; }
        public IList<PropertyInfo> Switches { get; }

        public ModelBindingDefinition()
        {
            var properties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.CanWrite).ToList();
            Ordinals = properties.Where(p => p.GetCustomAttribute<ArgsMemberSwitchAttribute>() != null)
                                 .OrderBy(p => p.GetCustomAttribute<ArgsMemberSwitchAttribute>().Ordinal).ToList();
            Switches = properties.Except(Ordinals).ToList();
        }

        /// <summary>
        /// Throws InvalidOperationException for more positional arguments than declared, an unknown or ambiguous switch
        /// or a switch without its value, and the conversion's exception for a value of the wrong form.
        /// </summary>
        public T CreateAndBind(string[] args)
        {
            T model = Activator.CreateInstance<T>();
            int ordinals = args.TakeWhile(a => !IsSwitch(a)).Count();
            if (ordinals > Ordinals.Count)
            {
                throw new InvalidOperationException($"Too many ordinal arguments: {ordinals} given, {Ordinals.Count} expected.");
            }
            for (int i = 0; i < ordinals; i++)
            {
                Set(model, Ordinals[i], args[i]);
            }
            for (int i = ordinals; i < args.Length; i++)
            {
                if (!IsSwitch(args[i]))
                {
                    throw new InvalidOperationException($"Unexpected argument '{args[i]}'.");
                }
                PropertyInfo property = FindSwitch(args[i].Substring(1));
                if (property.PropertyType == typeof(bool))
                {
                    property.SetValue(model, true);
                }
                else if (i + 1 < args.Length && !IsSwitch(args[i + 1]))
                {
                    Set(model, property, args[++i]);
                }
                else
                {
                    throw new InvalidOperationException($"Switch '{args[i]}' needs a value.");
                }
            }
            return model;
        }

        static bool IsSwitch(string arg)
        {
            return arg.Length > 1 && (arg[0] == '/' || arg[0] == '-');
        }

        PropertyInfo FindSwitch(string name)
        {
            var exact = Switches.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
            var matches = Switches.Where(p => p.Name.StartsWith(name, StringComparison.OrdinalIgnoreCase)).ToList();
            if (exact == null && matches.Count != 1)
            {
                throw new InvalidOperationException(matches.Count == 0 ? $"Unknown switch '/{name}'." : $"Switch '/{name}' is ambiguous.");
            }
            return exact ?? matches[0];
        }

        static void Set(T model, PropertyInfo property, string value)
        {
            property.SetValue(model, TypeDescriptor.GetConverter(property.PropertyType).ConvertFromInvariantString(value));
        }

        /// <summary>
        /// The shortest prefix of the switch's name that no other switch starts with.
        /// </summary>
        public string ShortName(PropertyInfo property)
        {
            for (int length = 1; length < property.Name.Length; length++)
            {
                string prefix = property.Name.Substring(0, length);
                if (Switches.Count(p => p.Name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase)) == 1) return prefix;
            }
            return property.Name;
        }
    }
}

namespace Args.Help
{
    public class MemberHelp
    {
        public string Name { get; set; }
        public string Sample { get; set; }
        public string HelpText { get; set; }
    }

    public class ModelHelp
    {
        public string Name { get; set; }
        public string Usage { get; set; }
        public IList<MemberHelp> Members { get; } = new List<MemberHelp>();
    }

    public class HelpProvider
    {
        public ModelHelp GenerateModelHelp<T>(ModelBindingDefinition<T> definition)
        {
            var help = new ModelHelp { Name = System.IO.Path.GetFileName(Assembly.GetEntryAssembly()?.Location ?? typeof(T).Name) };
            var usage = new StringBuilder(help.Name);
            foreach (var ordinal in definition.Ordinals)
            {
                usage.Append($" <{ordinal.Name}>");
                help.Members.Add(new MemberHelp { Name = ordinal.Name, Sample = $"<{ordinal.Name}>", HelpText = Description(ordinal) });
            }
            foreach (var property in definition.Switches)
            {
                string value = property.PropertyType == typeof(bool) ? "" : $" <{property.PropertyType.Name}>";
                usage.Append($" [/{definition.ShortName(property)}{value}]");
                help.Members.Add(new MemberHelp
                {
                    Name = property.Name,
                    Sample = $"/{definition.ShortName(property)}, /{property.Name}{value}",
                    HelpText = Description(property),
                });
            }
            help.Usage = usage.ToString();
            return help;
        }

        static string Description(PropertyInfo property)
        {
            return property.GetCustomAttribute<DescriptionAttribute>()?.Description ?? "";
        }
    }
}

namespace Args.Help.Formatters
{
    public interface IHelpFormatter
    {
        string Format(ModelHelp modelHelp);
    }

    /// <summary>
    /// Usage line, then one entry per member: its sample after samplePadding spaces and its description, wrapped to
    /// the width, after descriptionPadding spaces more.
    /// </summary>
    public class ConsoleHelpFormatter : IHelpFormatter
    {
        readonly int width, samplePadding, descriptionPadding;

        public ConsoleHelpFormatter(int width, int samplePadding, int descriptionPadding)
        {
            this.width = width;
            this.samplePadding = samplePadding;
            this.descriptionPadding = descriptionPadding;
        }

        public string Format(ModelHelp modelHelp)
        {
            var text = new StringBuilder();
            text.AppendLine("Usage: " + modelHelp.Usage);
            foreach (var member in modelHelp.Members)
            {
                text.AppendLine();
                text.AppendLine(new string(' ', samplePadding) + member.Sample);
                string indent = new string(' ', samplePadding + descriptionPadding);
                var line = new StringBuilder(indent);
                foreach (string word in member.HelpText.Split(' '))
                {
                    if (line.Length > indent.Length && line.Length + 1 + word.Length > width)
                    {
                        text.AppendLine(line.ToString());
                        line = new StringBuilder(indent);
                    }
                    line.Append(line.Length > indent.Length ? " " + word : word);
                }
                text.AppendLine(line.ToString());
            }
            return text.ToString();
        }
    }

    public static class HelpFormatterExtensions
    {
        public static string GetHelp(this IHelpFormatter formatter, ModelHelp modelHelp)
        {
            return formatter.Format(modelHelp);
        }
    }
}
