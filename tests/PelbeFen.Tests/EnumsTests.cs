using System;
using System.ComponentModel;
using PelbeFen;
using Xunit;
using static PelbeFen.Enums;

namespace PelbeFen.Tests
{
    public class EnumsTests
    {
        [Fact]
        public void ContentFileChecks_CompareLastExtensionWithDescriptions()
        {
            Assert.True(IsAllowedLocalContentFile("Setup.EXE"));
            Assert.False(IsAllowedLocalContentFile("install.ps1"));
            Assert.True(IsAllowedAdditionalContentFile("install.ps1"));
            Assert.False(IsAllowedAdditionalContentFile("readme"));
            Assert.False(IsAllowedLocalContentFile(" "));
        }

        [Fact]
        public void TaskKindTag_GivesCategoryAndItsDescription()
        {
            var tag = TaskKind.AutoEnrolledConfigMgrApplication.GetAttribute<NotificationTagAttribute>();

            Assert.Equal(TaskCategory.ConfigMgrApp, tag.Category);
            Assert.Equal("ConfigMgr Application", tag.Category.GetDescription());
        }

        [Fact]
        public void EnumDescriptionConverter_ShowsDescriptionElseName()
        {
            TypeConverter converter = TypeDescriptor.GetConverter(typeof(ResumeRanges));

            Assert.Equal("Two Weeks", converter.ConvertToString(ResumeRanges.TwoWeeks));
            Assert.Equal("99", converter.ConvertToString((ResumeRanges)99));
            Assert.Throws<ArgumentException>(() => new EnumDescriptionConverter<int>());
        }
    }
}
