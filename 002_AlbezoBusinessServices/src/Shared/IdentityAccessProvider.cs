/*
 * Marks identity models with whether the current resource may access the entity each one points
 * to. Callers pass tuples of an abbreviation, a model object and a field name. Only IdentityModel
 * of Guid or nullable Guid with a non-empty id are kept, grouped by upper-cased abbreviation and
 * optionally narrowed to a comma-separated field list. One repository check per abbreviation runs
 * concurrently, and each result is written back onto every model carrying that id, along with a
 * display abbreviation.
 */
using System.Linq;

namespace Albezo.BusinessServices.Shared;

public class IdentityAccessProvider : IIdentityAccessProvider
{
    private readonly Albezo.BusinessServices.Repositories.EntityAccessCheck.IEntityAccessCheckRepository _entityAccessCheckRepository;

    public IdentityAccessProvider(Albezo.BusinessServices.Repositories.EntityAccessCheck.IEntityAccessCheckRepository entityAccessCheckRepository)
    {
        _entityAccessCheckRepository = entityAccessCheckRepository ?? throw new System.ArgumentNullException(nameof(entityAccessCheckRepository));
    }

    public async System.Threading.Tasks.Task UpdateIdentityAccessAsync(Albezo.CommonServices.Framework.ExecutionContext executionContext, string filterFields = default, params (string Abbreviation, object Dataset, string Field)[] identities)
    {
        if (!identities.Any()) return;

        // Entries are compared case-insensitively but not trimmed, so "Owner,Manager" matches
        // field "manager" but not " Manager".
        var _fieldsToUpdate = string.IsNullOrWhiteSpace(filterFields) ? System.Linq.Enumerable.Empty<string>().ToLookup(f => f, f => f, System.StringComparer.OrdinalIgnoreCase) : (filterFields ?? string.Empty).Split(',').Where(x => !string.IsNullOrWhiteSpace(x)).ToLookup(f => f, f => f, System.StringComparer.OrdinalIgnoreCase);

        // Blank abbreviations are dropped, and upper-casing the key makes "prj" and "PRJ" share
        // one group and one check.
        var lookupOfIdentities = identities.Where(p => ! string.IsNullOrWhiteSpace(p.Abbreviation)).ToLookup(k => k.Abbreviation.ToUpper(), v => v);

        var lookupForExecution = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<(object Model, System.Guid Id, bool Nullable)>>();
        foreach (var abbreviationGroup in lookupOfIdentities)
        {
            var guids = new System.Collections.Generic.List<(object Model, System.Guid Id, bool Nullable)>();
            // ReSharper disable once PossibleMultipleEnumeration
            foreach (var item in abbreviationGroup.Where(t => t.Dataset is not null && !string.IsNullOrWhiteSpace(t.Field)))
            {
                var t = item.Dataset.GetType();

                // Only these two exact types are accepted; other objects, including subclasses,
                // are skipped.
                if (t != typeof(Albezo.WebApi.Models.IdentityModel<System.Guid>) && t != typeof(Albezo.WebApi.Models.IdentityModel<System.Guid?>)) continue;

                // The field filter applies only when filterFields is non-blank.
                if (!string.IsNullOrWhiteSpace(filterFields) && !_fieldsToUpdate.Contains(item.Field)) continue;

                var nullable = false;
                var id = System.Guid.Empty;
                if (t == typeof(Albezo.WebApi.Models.IdentityModel<System.Guid?>))
                {
                    // A null id becomes Guid.Empty, so the check below skips it.
                    id = ((Albezo.WebApi.Models.IdentityModel<System.Guid?>)item.Dataset).Id ?? System.Guid.Empty;
                    nullable = true;
                }
                else
                {
                    id = ((Albezo.WebApi.Models.IdentityModel<System.Guid>)item.Dataset).Id;
                }

                if (id == System.Guid.Empty) continue;

                guids.Add((item.Dataset, id, nullable));
            }

            if (guids.Any())
            {
                // Only groups with at least one usable id are added, so every repository call gets
                // a non-empty id array.
                lookupForExecution.Add(abbreviationGroup.Key, guids);
            }

        }

        if (!lookupForExecution.Any()) return;

        // Each result key holds the abbreviation and the entity id. The abbreviation indexes
        // lookupForExecution below, so it must equal the key that was sent.
        var dicResults = (await System.Threading.Tasks.Task.WhenAll(lookupForExecution.Keys.ToList().Select(k => _entityAccessCheckRepository.Check(executionContext.ResourceId, k, lookupForExecution[k].Select(x => x.Id).ToArray())))).SelectMany(x => x.ToList()).Select(x => (x.Key.Item1, x.Key.Item2, x.Value)).ToList();

        foreach (var (abbreviation, entityId, accessible) in dicResults)
        // ReSharper disable once LoopCanBeConvertedToQuery
        {
            // ReSharper disable once PossibleMultipleEnumeration
            foreach (var (model, guid, nullable) in lookupForExecution[abbreviation].Where(x => x.Id.Equals(entityId)).Select(x => x))
            {
                // A leading "!" is removed before mapping, so "!REQ_VIEW" becomes "REQ_VIEW" and
                // then "REQ".
                var entityAbbreviation = abbreviation.StartsWith("!", System.StringComparison.OrdinalIgnoreCase) ? abbreviation.Substring(1) : abbreviation;

                // The cast must match the model's real generic type, which is why the nullable
                // flag was stored.
                if (nullable)
                {
                    ((Albezo.WebApi.Models.IdentityModel<System.Guid?>)model).Abbreviation = GetEntityAbbreviation(entityAbbreviation);
                    ((Albezo.WebApi.Models.IdentityModel<System.Guid?>)model).Accessible = accessible;
                    continue;
                }

                ((Albezo.WebApi.Models.IdentityModel<System.Guid>)model).Abbreviation = GetEntityAbbreviation(entityAbbreviation);
                ((Albezo.WebApi.Models.IdentityModel<System.Guid>)model).Accessible = accessible;
            }
        }

    }

    /// <summary>
    /// Maps the two view abbreviations to their base form and returns any other value as given.
    /// </summary>
    private string GetEntityAbbreviation(string abbreviation)
    {
        switch (abbreviation.ToUpper())
        {
            case "REQ_VIEW":
                return "REQ";
            case "PRJ_VIEW":
                return "PRJ";
            
        }

        return abbreviation;
    }
}
