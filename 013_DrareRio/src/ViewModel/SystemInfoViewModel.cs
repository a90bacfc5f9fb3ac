/*
 * Caliburn.Micro screen, internal to the assembly because it has no access modifier. It exposes
 * four read-only collection views (components, system info, memory info and mounted elements),
 * plus InfoVisibility and LoadingVisibility for switching between the content and a loading state.
 */
using Caliburn.Micro;
using System.ComponentModel;
using DrareRio.DataElement;
using System.Windows;
using GarmeBex.Entities;
using GarmeBex.Process;
using GarmeBex.Tools;

namespace DrareRio.ViewModel
{
    class SystemInfoViewModel : Screen
    {
        public ICollectionView ComponentsList { get; }

        public ICollectionView SystemInfoList { get; }

        public ICollectionView MemoryInfoList { get; }

        public ICollectionView MountedElementList { get; }

        public Visibility InfoVisibility { get; }

        public Visibility LoadingVisibility { get; }
    }
}
