// Stand-in for Blend's System.Windows.Interactivity, which no package registry serves: a behaviour
// that is attached to one object from code.
namespace System.Windows.Interactivity
{
    public abstract class Behavior<T> : DependencyObject where T : DependencyObject
    {
        public T AssociatedObject { get; private set; }

        /// <summary>
        /// Attaches the behaviour to associatedObject, then calls OnAttached.
        /// </summary>
        public void Attach(T associatedObject)
        {
            this.AssociatedObject = associatedObject;
            this.OnAttached();
        }

        protected virtual void OnAttached()
        {
        }
    }
}
