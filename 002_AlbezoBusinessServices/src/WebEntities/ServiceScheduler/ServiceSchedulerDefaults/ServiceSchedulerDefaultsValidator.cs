using Albezo.WebApi.Models.ServiceScheduler;
using FluentValidation;

namespace Albezo.BusinessServices.WebEntities.ServiceScheduler.ServiceSchedulerDefaults
{
    /// <summary>
    /// Default validator.
    /// </summary>
    public class ServiceSchedulerDefaultsValidator : AbstractValidator<ServiceSchedulerDefaultsModel>
    {
    }
}
