using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Mimevel.Wpf.DiagramDesigner.StateMachineItems
{
    /// <summary>
    /// An element of a process diagram: start, state, global condition or end. X and Y are its
    /// place on the canvas; toolbox templates have none.
    /// </summary>
    public abstract class StateMachineItem : INotifyPropertyChanged
    {
        private string key, name, description, color;

        protected StateMachineItem(string name, double? x, double? y, string color)
        {
            this.name = name;
            this.color = color;
            X = x;
            Y = y;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void Set<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public double? X { get; set; }
        public double? Y { get; set; }
        public object eAgenturObject { get; set; }

        public string Key { get => key; set => Set(ref key, value); }
        public string Name { get => name; set => Set(ref name, value); }
        public string Description { get => description; set => Set(ref description, value); }

        /// <summary>Background as brush text, e.g. "#FFFFA500".</summary>
        public string Color { get => color; set => Set(ref color, value); }

        /// <summary>
        /// A new item with the same values, without the handlers of this one (a toolbox template
        /// dropped on the canvas).
        /// </summary>
        public StateMachineItem Clone()
        {
            var copy = (StateMachineItem)MemberwiseClone();
            copy.PropertyChanged = null;
            return copy;
        }

        public override string ToString() => Name;
    }

    public class StateMachineItemStart : StateMachineItem
    {
        public StateMachineItemStart(double? x, double? y) : base("Start", x, y, "#FF90EE90") { }
    }

    public class StateMachineItemState : StateMachineItem
    {
        public StateMachineItemState(string name, double? x, double? y) : base(name, x, y, "#FFADD8E6") { }
    }

    /// <summary>
    /// A condition that is checked in every state; ZU_DefaultPriority is the priority of the
    /// follow-up it creates.
    /// </summary>
    public class StateMachineItemGlobalCondition : StateMachineItem
    {
        private int? defaultPriority;

        public StateMachineItemGlobalCondition(string name, double? x, double? y) : base(name, x, y, "#FFFFA500") { }

        public int? ZU_DefaultPriority { get => defaultPriority; set => Set(ref defaultPriority, value); }
    }

    public class StateMachineItemTerminate : StateMachineItem
    {
        public StateMachineItemTerminate(double? x, double? y) : base("Ende", x, y, "#FFD3D3D3") { }
    }
}
